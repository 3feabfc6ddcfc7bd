Imports MySql.Data.MySqlClient
''' <summary>
''' Describes the MySQL Server connection
''' </summary>
''' <remarks></remarks>
Public Class TMySession
	Implements IDisposable
    ''' <summary>
    ''' The connection object is created once in the constructor and reused for every Open and
    ''' Close, so Connection always returns the same instance.
    ''' </summary>
    Private _conn As MySqlConnection
    Private _UserName As String
    Private _HostName As String
    Private _Password As String
    Private _DatabaseName As String
    ''' <summary>
    ''' The default MySQL TCP port, used when Port is never set.
    ''' </summary>
    Private _Port As Integer = 3306
#Region "Properties"
    ''' <summary>
    ''' public, Returned MySqlConnection for the given MySession
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Connection() As MySqlConnection
        Get
            Return _conn
        End Get
    End Property
    ''' <summary>
    ''' public, Initialize TMySession into the class constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        _conn = New MySqlConnection()
    End Sub
    Private _LoginTimeOut As Long = 2000
    Property LoginTimeOut() As Long
        Get
            Return _LoginTimeOut
        End Get
        Set(ByVal Value As Long)
            _LoginTimeOut = Value
        End Set
    End Property
    Private _Exception As EMySQLSessionException
    ''' <summary>
    ''' public, protected the EMySQLSessionException variable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Exception() As EMySQLSessionException
        Get
            Return _Exception
        End Get
    End Property
    ''' <summary>
    ''' public, Property of UserName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property
    ''' <summary>
    ''' public, Property of Password
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property
    ''' <summary>
    ''' public, Property of HostName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(ByVal Value As String)
            _HostName = Value
        End Set
    End Property
    ''' <summary>
    ''' public, Property of DatabaseHame
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DatabaseName() As String
        Get
            Return _DatabaseName
        End Get
        Set(ByVal Value As String)
            _DatabaseName = Value
        End Set
    End Property
    ''' <summary>
    ''' description, Connect to this server via TCP/IP
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>default: 3306</remarks>
    Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal Value As Integer)
            _Port = Value
        End Set
    End Property
    Public Property Connected() As Boolean
        Get
            ' Only Open, Executing and Fetching count as connected, so Closed, Connecting and
            ' Broken all report False.
            If _conn.State() <> ConnectionState.Executing AndAlso _conn.State() <> ConnectionState.Fetching AndAlso _conn.State() <> ConnectionState.Open Then
                Return False
            End If
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True opens the connection from the current property values, and setting
            ' False closes it.
            If Value = True Then
                Open()
            Else
                Close()
            End If
        End Set
    End Property
    ''' <summary>
    ''' public, Create a connection string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectionString() As String
        Get
            ' For example, HostName db1, DatabaseName sales, UserName app and the default port
            ' give "server=db1;database=sales;user id=app;password=<password>;port=3306". The
            ' builder quotes values that hold ; or =. The string is rebuilt on every read.
            Return New MySqlConnectionStringBuilder With {.Server = HostName, .Database = DatabaseName, .UserID = UserName, .Password = Password, .Port = Port}.ConnectionString
        End Get
    End Property
#End Region
#Region "Methods"
    ''' <summary>
    ''' protected, Open the connection to a MySql server 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Open()
        Try
            ' The string is assigned just before opening, so changes to host, user, password,
            ' database or port since the last open take effect here.
            _conn.ConnectionString = ConnectionString
            _conn.Open()
        Catch ex As Exception
            ' Any failure, such as an unknown host or a rejected login, is rethrown as
            ' EMySQLSessionException with the original exception as inner exception.
            Throw New EMySQLSessionException(ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' protected, Close the connection to a MySql server 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Close()
        Try
            _conn.Close()
        Catch ex As Exception
            ' Errors from closing are wrapped the same way as errors from opening.
            Throw New EMySQLSessionException(ex.Message, ex)
        End Try
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _conn.Dispose()
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' public Dispose the connection object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
