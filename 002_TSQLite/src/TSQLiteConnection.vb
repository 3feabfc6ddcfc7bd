' Wraps a System.Data.SQLite connection whose settings are kept in fields and turned into a
' connection string only when Connected is set to True, so changes made while it is open apply at
' the next open. GetConnectionString writes the file name and version, then only the settings that
' differ from the DEFAULT_ constants. A single SQLiteCommand is bound to the inner connection in
' the constructor and carries the BEGIN, COMMIT and ROLLBACK statements, so those need an open
' connection. ChangePassword briefly opens a closed connection to rekey it, and Dispose releases
' the inner connection.
Imports System
Imports System.Text

Public Class TSQLiteConnection
    Implements IDisposable

    ''' <summary>
    ''' The version string goes into every connection string. The other constants below are both the
    ''' initial field values set in New and the baseline GetConnectionString compares against, so
    ''' changing one changes which keys appear in the string.
    ''' </summary>
    Private Const SQLITE_VERSION As String = "3"
    Private Const DEFAULT_CACHE_SIZE As Integer = 2000
    Private Const DEFAULT_SYNCHRONOUS As TSQLiteSynchronous = TSQLiteSynchronous.Normal
    Private Const DEFAULT_PAGE_SIZE As TSQLitePageSize = TSQLitePageSize.Size1024
    Private Const DEFAULT_ENLIST As Boolean = True
    Private Const DEFAULT_POOLING As Boolean = False
    Private Const DEFAULT_FAIL_IF_MISSING As Boolean = False
    Private Const DEFAULT_MAX_PAGE_COUNT As Integer = 0
    Private Const DEFAULT_LEGACY_FORMAT As Boolean = False
    Private Const DEFAULT_TIMEOUT As Integer = 30
    Private Const DEFAULT_JOURNAL_MODE As TSQLiteJournalMode = TSQLiteJournalMode.Delete
    Private Const DEFAULT_READ_ONLY As Boolean = False
    Private Const DEFAULT_MAX_POOL_SIZE As Integer = 100
    Private Const DEFAULT_USE_UTF16_ENCODING As Boolean = False
    Private Const DEFAULT_BINARY_GUID As Boolean = False
    Private Const DEFAULT_DATETIME_FORMAT As TSQLiteDateTimeFormat = TSQLiteDateTimeFormat.ISO8601

    Private _Enlist As Boolean
    Private _CacheSize As Integer
    Private _Version As String
    Private _Conn As System.Data.SQLite.SQLiteConnection
    Private _FileName As String
    Private _UseUTF16Encoding As Boolean
    Private _DateTimeFormat As TSQLiteDateTimeFormat
    Private _BinaryGUID As Boolean
    Private _Synchronous As TSQLiteSynchronous
    Private _PageSize As TSQLitePageSize
    Private _Password As String
    Private _Pooling As Boolean
    Private _FailIfMissing As Boolean
    Private _MaxPageCount As Integer
    Private _LegacyFormat As Boolean
    Private _Timeout As Integer
    Private _JournalMode As TSQLiteJournalMode
    Private _ReadOnly As Boolean
    Private _MaxPoolSize As Integer
    ''' <summary>
    ''' BeginTransaction, Commit and Rollback share this command, and each overwrites its
    ''' CommandText before running it; it is bound to _Conn once in New.
    ''' </summary>
    Private _Command As New System.Data.SQLite.SQLiteCommand
    ''' <summary>
    ''' Guards Dispose so the inner connection is disposed only on the first call.
    ''' </summary>
    Private disposedValue As Boolean = False

    Public Enum TSQLiteSynchronous
        Normal
        Full
        Off
    End Enum

    Public Enum TSQLiteJournalMode
        Delete
        Persist
        Off
    End Enum

    Public Enum TSQLiteDateTimeFormat
        Ticks
        ISO8601
        JulianDay
    End Enum

    ''' <summary>
    ''' GetConnectionString maps each member to the byte count in its name; the members' own numeric
    ''' values (0 to 4) are not page sizes.
    ''' </summary>
    Public Enum TSQLitePageSize
        Size512
        Size1024
        Size2048
        Size4096
        Size8192
    End Enum

    ''' <summary>
    ''' Copies every default into its field. Nothing reaches the inner connection until Connected is
    ''' set to True, which builds the connection string from these fields.
    ''' </summary>
    Public Sub New()
        ' _Conn is created here and never replaced, so the command binding on the next line stays
        ' valid for the object's whole life.
        _Conn = New System.Data.SQLite.SQLiteConnection
        _Command.Connection = _Conn
        _BinaryGUID = DEFAULT_BINARY_GUID
        _UseUTF16Encoding = DEFAULT_USE_UTF16_ENCODING
        _CacheSize = DEFAULT_CACHE_SIZE
        _DateTimeFormat = DEFAULT_DATETIME_FORMAT
        _Synchronous = DEFAULT_SYNCHRONOUS
        _PageSize = DEFAULT_PAGE_SIZE
        _Enlist = DEFAULT_ENLIST
        _Pooling = DEFAULT_POOLING
        _FailIfMissing = DEFAULT_FAIL_IF_MISSING
        _MaxPageCount = DEFAULT_MAX_PAGE_COUNT
        _JournalMode = DEFAULT_JOURNAL_MODE
        _ReadOnly = DEFAULT_READ_ONLY
        _MaxPoolSize = DEFAULT_MAX_POOL_SIZE
        _Version = SQLITE_VERSION
        _FileName = String.Empty
        _Password = String.Empty
        _LegacyFormat = DEFAULT_LEGACY_FORMAT
        _Timeout = DEFAULT_TIMEOUT
    End Sub

    ''' <summary>
    ''' Runs a plain BEGIN on the shared command, so the connection must already be open, and
    ''' provider errors pass through unwrapped; Commit and Rollback end the transaction the same
    ''' way.
    ''' </summary>
    Public Sub BeginTransaction()
        _Command.CommandText = "BEGIN"
        _Command.ExecuteNonQuery()
    End Sub

    Public Sub Commit()
        _Command.CommandText = "COMMIT"
        _Command.ExecuteNonQuery()
    End Sub

    Public Sub Rollback()
        _Command.CommandText = "ROLLBACK"
        _Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Sends the current Password value to the connection as its new key. A closed connection is
    ''' reopened with the connection string, and so the key, of its last open for the call and
    ''' closed again, so the caller's connected state is unchanged.
    ''' </summary>
    Public Sub ChangePassword()
        Dim WasConnected As Boolean = Me.Connected

        If (Not WasConnected) Then
            _Conn.Open()
        End If

        Try
            ' The key sent is whatever Password holds now, so set Password first; setting Password
            ' alone only changes the connection strings built at later opens.
            _Conn.ChangePassword(_Password)
        Finally
            If (Not WasConnected) Then
                Me.Connected = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Like the other settings below, this value is only stored and is read when Connected is set
    ''' to True, so a change made while open does not affect the current connection.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property

    Public ReadOnly Property Version() As Object
        Get
            Return _Version
        End Get
    End Property

    Public Property BinaryGUID() As Boolean
        Get
            Return _BinaryGUID
        End Get
        Set(ByVal Value As Boolean)
            _BinaryGUID = Value
        End Set
    End Property

    Public Property UseUTF16Encoding() As Boolean
        Get
            Return _UseUTF16Encoding
        End Get
        Set(ByVal Value As Boolean)
            _UseUTF16Encoding = Value
        End Set
    End Property

    Public Property CacheSize() As Integer
        Get
            Return _CacheSize
        End Get
        Set(ByVal Value As Integer)
            _CacheSize = Value
        End Set
    End Property

    Public Property DateTimeFormat() As TSQLiteDateTimeFormat
        Get
            Return _DateTimeFormat
        End Get
        Set(ByVal Value As TSQLiteDateTimeFormat)
            _DateTimeFormat = Value
        End Set
    End Property

    Public Property Synchronous() As TSQLiteSynchronous
        Get
            Return _Synchronous
        End Get
        Set(ByVal Value As TSQLiteSynchronous)
            _Synchronous = Value
        End Set
    End Property

    Public Property PageSize() As TSQLitePageSize
        Get
            Return _PageSize
        End Get
        Set(ByVal Value As TSQLitePageSize)
            _PageSize = Value
        End Set
    End Property

    Public Property Enlist() As Boolean
        Get
            Return _Enlist
        End Get
        Set(ByVal Value As Boolean)
            _Enlist = Value
        End Set
    End Property

    Public Property Pooling() As Boolean
        Get
            Return _Pooling
        End Get
        Set(ByVal Value As Boolean)
            _Pooling = Value
        End Set
    End Property

    Public Property FailIfMissing() As Boolean
        Get
            Return _FailIfMissing
        End Get
        Set(ByVal Value As Boolean)
            _FailIfMissing = Value
        End Set
    End Property

    Public Property MaxPageCount() As Integer
        Get
            Return _MaxPageCount
        End Get
        Set(ByVal Value As Integer)
            _MaxPageCount = Value
        End Set
    End Property

    Public Property JournalMode() As TSQLiteJournalMode
        Get
            Return _JournalMode
        End Get
        Set(ByVal Value As TSQLiteJournalMode)
            _JournalMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Inverse view of _ReadOnly: setting Editable to False makes the next connection string carry
    ''' Read Only=True, and setting it to True returns to the default, which adds no key.
    ''' </summary>
    Public Property Editable() As Boolean
        Get
            Return _ReadOnly = False
        End Get
        Set(ByVal Value As Boolean)
            _ReadOnly = (Value = False)
        End Set
    End Property

    Public Property MaxPoolSize() As Integer
        Get
            Return _MaxPoolSize
        End Get
        Set(ByVal Value As Integer)
            _MaxPoolSize = Value
        End Set
    End Property

    Public Property LegacyFormat() As Boolean
        Get
            Return _LegacyFormat
        End Get
        Set(ByVal Value As Boolean)
            _LegacyFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty Password adds no key to the connection string; any other value is appended exactly
    ''' as given.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(ByVal Value As Integer)
            _Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from the current fields on every read, so it can differ from the string the open
    ''' connection was built with.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Return GetConnectionString()
        End Get
    End Property

    ''' <summary>
    ''' The getter counts any state other than Closed as connected. Setting True rebuilds the
    ''' connection string and opens; setting False closes.
    ''' </summary>
    Public Property Connected() As Boolean
        Get
            Return _Conn.State <> System.Data.ConnectionState.Closed
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                ' The string is rebuilt on each open, so setting changes made since the last open
                ' take effect here.
                _Conn.ConnectionString = GetConnectionString()

                Try
                    _Conn.Open()
                Catch ex As Exception
                    ' Only the message is carried over; the provider exception is not kept as the
                    ' inner exception.
                    Throw New ESQLiteConnectionException(ex.Message)
                End Try
            Else
                _Conn.Close()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the inner provider connection; TSQLiteQuery binds its command to this object.
    ''' </summary>
    Public ReadOnly Property Connection() As System.Data.SQLite.SQLiteConnection
        Get
            Return _Conn
        End Get
    End Property

    ''' <summary>
    ''' Builds Data Source and Version, then adds one key per setting that differs from its default.
    ''' For example, FileName data.db with CacheSize 4000 and everything else at default gives Data
    ''' Source=data.db;Version=3;Cache Size=4000.
    ''' </summary>
    Private Function GetConnectionString() As String
        Dim sb As New StringBuilder

        sb.Append("Data Source=" + _FileName)
        sb.Append(";Version=" + _Version)

        ' Each block below first compares against the matching DEFAULT_ constant, so a setting
        ' left at its default adds nothing and the key is left out entirely.
        If (_UseUTF16Encoding <> DEFAULT_USE_UTF16_ENCODING) Then
            If (_UseUTF16Encoding) Then
                sb.Append(";UseUTF16Encoding=True")
            Else
                sb.Append(";UseUTF16Encoding=False")
            End If
        End If

        If _DateTimeFormat <> DEFAULT_DATETIME_FORMAT Then
            Select Case _DateTimeFormat
                Case TSQLiteDateTimeFormat.ISO8601
                    sb.Append(";DateTimeFormat=ISO8601")
                Case TSQLiteDateTimeFormat.JulianDay
                    sb.Append(";DateTimeFormat=JulianDay")
                Case TSQLiteDateTimeFormat.Ticks
                    sb.Append(";DateTimeFormat=Ticks")
            End Select
        End If

        If (_BinaryGUID <> DEFAULT_BINARY_GUID) Then
            If (_BinaryGUID) Then
                sb.Append(";BinaryGUID=On")
            Else
                sb.Append(";BinaryGUID=Off")
            End If
        End If

        If _CacheSize <> DEFAULT_CACHE_SIZE Then
            sb.Append(";Cache Size=" + _CacheSize.ToString)
        End If

        If (_Synchronous <> DEFAULT_SYNCHRONOUS) Then
            Select Case _Synchronous
                Case TSQLiteSynchronous.Full
                    sb.Append(";Synchronous=Full")
                Case TSQLiteSynchronous.Normal
                    sb.Append(";Synchronous=Normal")
                Case TSQLiteSynchronous.Off
                    sb.Append(";Synchronous=Off")
            End Select
        End If

        If (_PageSize <> DEFAULT_PAGE_SIZE) Then
            Select Case _PageSize
                Case TSQLitePageSize.Size512
                    sb.Append(";Page Size=512")
                Case TSQLitePageSize.Size1024
                    sb.Append(";Page Size=1024")
                Case TSQLitePageSize.Size2048
                    sb.Append(";Page Size=2048")
                Case TSQLitePageSize.Size4096
                    sb.Append(";Page Size=4096")
                Case TSQLitePageSize.Size8192
                    sb.Append(";Page Size=8192")
            End Select
        End If

        If (_Password.Length > 0) Then
            sb.Append(";Password=" + _Password)
        End If

        ' Boolean keys spell their values differently: Y/N here, On/Off for BinaryGUID, and
        ' True/False for the rest.
        If (_Enlist <> DEFAULT_ENLIST) Then
            If (_Enlist) Then
                sb.Append(";Enlist=Y")
            Else
                sb.Append(";Enlist=N")
            End If
        End If

        If (_Pooling <> DEFAULT_POOLING) Then
            If (_Pooling) Then
                sb.Append(";Pooling=True")
            Else
                sb.Append(";Pooling=False")
            End If
        End If

        If (_FailIfMissing <> DEFAULT_FAIL_IF_MISSING) Then
            If (_FailIfMissing) Then
                sb.Append(";FailIfMissing=True")
            Else
                sb.Append(";FailIfMissing=False")
            End If
        End If

        If (_MaxPageCount <> DEFAULT_MAX_PAGE_COUNT) Then
            sb.Append(";Max Page Count=" + _MaxPageCount.ToString)
        End If

        If (_LegacyFormat <> DEFAULT_LEGACY_FORMAT) Then
            If (_LegacyFormat) Then
                sb.Append(";Legacy Format=True")
            Else
                sb.Append(";Legacy Format=False")
            End If
        End If

        ' The Timeout property is written under the Default Timeout key.
        If (_Timeout <> DEFAULT_TIMEOUT) Then
            sb.Append(";Default Timeout=" + _Timeout.ToString)
        End If

        If (_JournalMode <> DEFAULT_JOURNAL_MODE) Then
            Select Case _JournalMode
                Case TSQLiteJournalMode.Delete
                    sb.Append(";Journal Mode=Delete")
                Case TSQLiteJournalMode.Off
                    sb.Append(";Journal Mode=Off")
                Case TSQLiteJournalMode.Persist
                    sb.Append(";Journal Mode=Persist")
            End Select
        End If

        If (_ReadOnly <> DEFAULT_READ_ONLY) Then
            If (_ReadOnly) Then
                sb.Append(";Read Only=True")
            Else
                sb.Append(";Read Only=False")
            End If
        End If

        If (_MaxPoolSize <> DEFAULT_MAX_POOL_SIZE) Then
            sb.Append(";Max Pool Size=" + _MaxPoolSize.ToString)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The disposing flag is not consulted. The inner connection is disposed on the first call
    ''' only, and later calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _Conn.Dispose()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
