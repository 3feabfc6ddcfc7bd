''' <summary>
''' Holds one MySQL connection entry: user, password, host, database and a port that starts at 3306.
''' It renders the entry two ways: as comma-joined text of all five values, and as a connection
''' string built from the properties.
''' </summary>
Public Class TMyConnectInfo

  Private _UserName As String
  Private _Password As String
  Private _HostName As String
  Private _DatabaseName As String
  Private _PortNo As Integer

  Public Sub New()
    _PortNo = 3306
  End Sub

  Public ReadOnly Property ToString() As String
    Get
      Return _UserName & "," & _Password & "," & _HostName & "," & _DatabaseName & "," & _PortNo.ToString()
    End Get
  End Property

  Public Property UserName() As String
    Get
      Return _UserName
    End Get
    Set(value As String)
      _UserName = Value
    End Set
  End Property

  Public Property Password() As String
    Get
      Return _Password
    End Get
    Set(value As String)
      _Password = Value
    End Set
  End Property

  Public Property HostName() As String
    Get
      Return _HostName
    End Get
    Set(value As String)
      _HostName = Value
    End Set
  End Property

  Public Property DatabaseName() As String
    Get
      Return _DatabaseName
    End Get
    Set(value As String)
      _DatabaseName = Value
    End Set
  End Property

  Public Property PortNo() As Integer
    Get
      Return _PortNo
    End Get
    Set(value As Integer)
      _PortNo = Value
    End Set
  End Property

  Public ReadOnly Property ConnectionString() As String
    Get
      ' The port is always appended, so an entry whose port was never set yields Port=3306. Empty
      ' or Nothing fields concatenate as empty text, for example Password=;.
      Return "Data Source=" & HostName & ";database=" & DatabaseName & ";User Id=" & UserName & ";Password=" & Password & ";Port=" & PortNo.ToString()
    End Get
  End Property

End Class
