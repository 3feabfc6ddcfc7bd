''' <summary>
''' Lists the server's connections from information_schema.processlist, optionally filtered by user,
''' database or host, and optionally leaving out this session's own connection. A private TMyQuery
''' on the given session holds the prepared SQL: the constructor and every filter setter rebuild it
''' through InitSQL, and Refresh runs it and turns each row into a TMyProcess. Filter changes
''' therefore take effect only on the next Refresh, and DataTable hands back a copy of the query's
''' raw result.
''' </summary>
Public Class TMyProcessList
    Implements IDisposable

    Private _List As List(Of TMyProcess)
    Private _User As String
    Private _Host As String
    Private _DB As String
    Private _MyQuery As TMyQuery
    Private _MyProcessID As Integer
    ''' <summary>
    ''' Fixed at construction; when True, the constructor looks up this session's id so that InitSQL
    ''' can exclude it.
    ''' </summary>
    Private _IgnoreMySelf As Boolean

#Region "Constructor & Destructor"
    ''' <summary>
    ''' Order matters here: the session's own id must be read before InitSQL binds it, and the
    ''' filters must be empty strings before InitSQL calls Length on them.
    ''' </summary>
    Public Sub New(ByVal AConnection As TMySession, ByVal AIgnoreMySelf As Boolean)
        MyBase.New()
        _List = New List(Of TMyProcess)
        _MyQuery = New TMyQuery
        _MyQuery.Session = AConnection
        _IgnoreMySelf = AIgnoreMySelf
        If AIgnoreMySelf Then SetMyProcessID()
        InitVariables()
        InitSQL()
    End Sub

#End Region

    Public ReadOnly Property MyProcessID() As Integer
        Get
            Return _MyProcessID
        End Get
    End Property

    ''' <summary>
    ''' Runs its own statement on the shared query object before the process list SQL is built, and
    ''' takes variable_value from the row the query is on right after Execute.
    ''' </summary>
    Private Sub SetMyProcessID()
        _MyQuery.Clear()
        _MyQuery.SQL.AppendLine("select")
        _MyQuery.SQL.AppendLine(" variable_value")
        _MyQuery.SQL.AppendLine("from")
        _MyQuery.SQL.AppendLine(" information_schema.session_variables")
        _MyQuery.SQL.AppendLine("where")
        _MyQuery.SQL.AppendLine("variable_name like '%PSEUDO_THREAD_ID%'")
        _MyQuery.Execute()
        _MyProcessID = _MyQuery.FieldAsInteger("variable_value")
        _MyQuery.Close()
    End Sub

    Private Sub InitVariables()
        _DB = String.Empty
        _Host = String.Empty
        _User = String.Empty
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Default Public ReadOnly Property Items(ByVal Index As Integer) As TMyProcess
        Get
            Return _List.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Each filter setter first clears all three filters, so only one is active at a time. For
    ''' example, setting User to "root" and then DB to "test" leaves only the database filter.
    ''' </summary>
    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            InitVariables()
            _User = value
            InitSQL()
        End Set
    End Property

    Public Property DB() As String
        Get
            Return _DB
        End Get
        Set(ByVal value As String)
            InitVariables()
            _DB = value
            InitSQL()
        End Set
    End Property

    Public Property Host() As String
        Get
            Return _Host
        End Get
        Set(ByVal value As String)
            InitVariables()
            _Host = value
            InitSQL()
        End Set
    End Property

    Private Sub InitSQL()
        _MyQuery.Clear()
        _MyQuery.SQL.AppendLine("select")
        _MyQuery.SQL.AppendLine(" ID")
        _MyQuery.SQL.AppendLine(",USER")
        _MyQuery.SQL.AppendLine(",HOST")
        _MyQuery.SQL.AppendLine(",DB")
        _MyQuery.SQL.AppendLine(",COMMAND")
        _MyQuery.SQL.AppendLine(",TIME")
        _MyQuery.SQL.AppendLine(",STATE")
        _MyQuery.SQL.AppendLine(",INFO")
        _MyQuery.SQL.AppendLine("from")
        _MyQuery.SQL.AppendLine(" information_schema.processlist")
        ' An Integer's text is never empty (0 gives "0"), so this test always passes and "where
        ' 1=1" is always added, letting each filter below start with "and".
        If _User.Length > 0 OrElse _DB.Length > 0 OrElse _Host.Length > 0 OrElse _MyProcessID.ToString.Length > 0 Then
            _MyQuery.SQL.AppendLine("where 1=1")
        End If
        If _User.Length > 0 Then
            _MyQuery.SQL.AppendLine("and USER LIKE ?user")
            ' The value is wrapped in % for a substring match: "ro" becomes "%ro%" and matches
            ' "root".
            _MyQuery.DeclareAndSet("user", "%" & _User & "%")
        End If
        If _DB.Length > 0 Then
            _MyQuery.SQL.AppendLine("and DB like ?db")
            _MyQuery.DeclareAndSet("db", "%" & _DB & "%")
        End If
        If _Host.Length > 0 Then
            _MyQuery.SQL.AppendLine("and host like ?host")
            _MyQuery.DeclareAndSet("host", "%" & _Host & "%")
        End If
        ' _MyProcessID stays at its default 0 when the constructor skipped the lookup, but it is
        ' bound only in this branch.
        If _IgnoreMySelf Then
            _MyQuery.SQL.AppendLine("and ID!=?id")
            _MyQuery.DeclareAndSet("id", _MyProcessID)
        End If
        _MyQuery.SQL.AppendLine("order by")
        _MyQuery.SQL.AppendLine(" id")
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch on every call, in the id order the SQL sorts by.
    ''' </summary>
    Public Sub Refresh()
        _List.Clear()
        _MyQuery.Execute()
        While Not _MyQuery.Eof
            Dim LProcess As New TMyProcess
            LProcess._Id = _MyQuery.FieldAsInteger("ID")
            LProcess._Host = _MyQuery.FieldAsString("HOST")
            LProcess._User = _MyQuery.FieldAsString("USER")
            LProcess._DB = _MyQuery.FieldAsString("DB")
            LProcess._Command = _MyQuery.FieldAsString("COMMAND")
            LProcess._Time = _MyQuery.FieldAsInteger("TIME")
            LProcess._State = _MyQuery.FieldAsString("STATE")
            LProcess._Info = _MyQuery.FieldAsString("INFO")
            _List.Add(LProcess)
            _MyQuery.MoveNext()
        End While
        _MyQuery.Close()
    End Sub

    Public ReadOnly Property DataTable() As DataTable
        Get
            ' DataTable.Copy duplicates both schema and rows, so callers can change the result
            ' without affecting the query's DataSet.
            Return _MyQuery.DataSet.Tables.Item(0).Copy
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Closes the query on the first call only; later calls just keep the flag set.
        If Not Me.disposedValue Then
            _MyQuery.Close()
        End If
        Me.disposedValue = True
    End Sub

#Region "Dispose implementation"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
