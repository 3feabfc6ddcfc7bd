''' <summary>
''' Switches statement profiling on or off for one session and reads the results back. A single
''' TMyQuery bound to that session carries every statement, so each call resets and reuses it.
''' Construction runs "set profiling=0", so profiling starts off. Refresh loads the SHOW PROFILES
''' summary into memory, and GetDetail takes an entry's query id to fetch its full breakdown.
''' </summary>
Public Class TMyProfileList
    Implements IDisposable

#Region "Private"
    Private MyQuery As TMyQuery
    #End Region

    #Region "Private properties"
    Private _List As List(Of TMyProfile)
    Private _Enabled As Boolean
    #End Region

    #Region "Constructor & destructor"
    Public Sub New(ByVal AConnection As TMySession)
        MyBase.New()
        MyQuery = New TMyQuery
        _List = New List(Of TMyProfile)
        MyQuery.Session = AConnection
        ' This goes through the property, so the constructor already sends a statement and needs a
        ' usable session.
        Enabled = False
    End Sub
    #End Region

    #Region "Public properties"

    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            SetEnabled(Value)
        End Set
    End Property

    ''' <summary>
    ''' The flag changes before Execute runs, so it holds the new value even if the statement fails.
    ''' </summary>
    Private Sub SetEnabled(ByVal AValue As Boolean)
        MyQuery.Clear()
        If AValue Then
            MyQuery.SQL.AppendLine("set profiling=1")
            _Enabled = True
        Else
            MyQuery.SQL.AppendLine("set profiling=0")
            _Enabled = False
        End If
        MyQuery.Execute()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property
    #End Region

    #Region "Public methods"
    Public Sub Refresh()
        _List.Clear()
        ' Closing first releases whatever SetEnabled or GetDetail left on the shared query before
        ' its text is replaced.
        MyQuery.Close()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("show profiles")
        MyQuery.Execute()
        While Not MyQuery.Eof
            Dim LProfile As New TMyProfile
            LProfile._ID = MyQuery.FieldAsInteger("Query_ID")
            LProfile._Duration = MyQuery.FieldAsDecimal("Duration")
            LProfile._SQL = MyQuery.FieldAsString("Query")
            _List.Add(LProfile)
            MyQuery.MoveNext()
        End While
        MyQuery.Close()
    End Sub

    Default Public ReadOnly Property Items(ByVal Index As Integer) As TMyProfile
        Get
            Return _List.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' AIndex is a position in the list from the last Refresh, not a query id: if entry 0 has ID 5,
    ''' this sends "show profile all for query 5". The table is returned as is rather than copied,
    ''' and the next call on this object reuses the query.
    ''' </summary>
    Public Function GetDetail(ByVal AIndex As Integer) As DataTable
        MyQuery.Close()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("show profile all for query " & _List.Item(AIndex).ID.ToString)
        MyQuery.Execute()
        Return MyQuery.DataSet.Tables.Item(0)
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            MyQuery.Dispose()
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
