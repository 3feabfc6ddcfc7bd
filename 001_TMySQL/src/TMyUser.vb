' Reads a MySQL account's privileges from the server's grant tables into read-only objects.
' TMyUserList runs one UNION query over mysql.user, db, tables_priv, columns_priv and procs_priv
' and creates a TMyUser for each distinct user and host pair. Each TMyUser owns a TMyQuery on the
' same session and five privilege holders that keep the user as owner and borrow that one query.
' TMyUser.Refresh calls the holders' Refresh one after another, and each of them clears the query,
' builds its SQL, binds ?host and ?user from the owner, reads the rows and closes the query before
' the next holder starts. Disposal runs downward: the user list disposes its users, and each user
' disposes its query and its holders.
Option Strict On
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds the single mysql.user row for the owner's host and user. Each Y/N privilege column becomes
''' a Boolean field, and the four limits, the password, the plugin and the authentication string are
''' kept as well. The 29 privilege flags are also copied into an indexed list, so a caller can loop
''' over them with Privs, PrivName and PrivCount.
''' </summary>
Public Class TMyGlobalPrivileges
  Implements IDisposable

  ''' <summary>
  ''' Holds copies of the Boolean flag values, not references to the fields, so it shows the fields
  ''' only as they were at the last InitList call (in the constructor or at the end of Refresh). A
  ''' later write to a flag field is not seen here until InitList runs again.
  ''' </summary>
  Private _PrivList As New List(Of Boolean)
  ''' <summary>
  ''' These Friend fields can be written from anywhere in the assembly, but only Refresh rebuilds
  ''' _PrivList afterwards. A direct write makes the named properties and the Privs indexer
  ''' disagree.
  ''' </summary>
  Friend _Password As String
  Friend _SelectPriv As Boolean
  Friend _InsertPriv As Boolean
  Friend _UpdatePriv As Boolean
  Friend _DeletePriv As Boolean
  Friend _CreatePriv As Boolean
  Friend _DropPriv As Boolean
  Friend _ReloadPriv As Boolean
  Friend _ShutdownPriv As Boolean
  Friend _ProcessPriv As Boolean
  Friend _FilePriv As Boolean
  Friend _GrantPriv As Boolean
  Friend _ReferencesPriv As Boolean
  Friend _IndexPriv As Boolean
  Friend _AlterPriv As Boolean
  Friend _ShowDbPriv As Boolean
  Friend _SuperPriv As Boolean
  Friend _CreateTmpTablePriv As Boolean
  Friend _LockTablesPriv As Boolean
  Friend _ExecutePriv As Boolean
  Friend _ReplSlavePriv As Boolean
  Friend _ReplClientPriv As Boolean
  Friend _CreateViewPriv As Boolean
  Friend _ShowViewPriv As Boolean
  Friend _CreateRoutinePriv As Boolean
  Friend _AlterRoutinePriv As Boolean
  Friend _CreateUserPriv As Boolean
  Friend _EventPriv As Boolean
  Friend _TriggerPriv As Boolean
  Friend _CreateTablespacePriv As Boolean
  ''' <summary>
  ''' The four limits are parsed with CInt from the field's text in Refresh. A value that is not
  ''' integer text, such as an empty string, makes Refresh throw.
  ''' </summary>
  Friend _MaxQuestions As Integer
  Friend _MaxUpdates As Integer
  Friend _MaxConnections As Integer
  Friend _MaxUserConnections As Integer
  Friend _Plugin As String
  Friend _AuthenticationString As String

  Private _Owner As TMyUser

  ''' <summary>
  ''' InitList runs at once, so Privs and PrivCount already give 29 entries before any Refresh. They
  ''' are all False because Boolean fields start as False. _Password, _Plugin and
  ''' _AuthenticationString stay Nothing until Clear or Refresh runs.
  ''' </summary>
  Public Sub New(AOwner As TMyUser)
    MyBase.New()
    _Owner = AOwner
    InitList()
  End Sub

  ''' <summary>
  ''' UserName and HostName read through to the owner on every call, so they always match the
  ''' identity that Refresh binds into its query.
  ''' </summary>
  Public ReadOnly Property UserName As String
    Get
      Return _Owner.UserName
    End Get
  End Property

  Public ReadOnly Property HostName As String
    Get
      Return _Owner.Host
    End Get
  End Property

  Public ReadOnly Property Password As String
    Get
      Return _Password
    End Get
  End Property

  ''' <summary>
  ''' This is the owner's query, and the owner's other privilege holders use the same one. A Refresh
  ''' here must finish and close it before another holder of the same user starts.
  ''' </summary>
  Private ReadOnly Property Query As TMyQuery
    Get
      Return _Owner.Query
    End Get
  End Property

  ''' <summary>
  ''' Puts every field back to an empty or zero value. A Refresh that finds no row then leaves no
  ''' values from an earlier user or run. Clear does not rebuild _PrivList; Refresh does that itself
  ''' at its end.
  ''' </summary>
  Public Sub Clear()
    _Password = String.Empty
    _SelectPriv = False
    _InsertPriv = False
    _UpdatePriv = False
    _DeletePriv = False
    _CreatePriv = False
    _DropPriv = False
    _ReloadPriv = False
    _ShutdownPriv = False
    _ProcessPriv = False
    _FilePriv = False
    _GrantPriv = False
    _ReferencesPriv = False
    _IndexPriv = False
    _AlterPriv = False
    _ShowDbPriv = False
    _SuperPriv = False
    _CreateTmpTablePriv = False
    _LockTablesPriv = False
    _ExecutePriv = False
    _ReplSlavePriv = False
    _ReplClientPriv = False
    _CreateViewPriv = False
    _ShowViewPriv = False
    _CreateRoutinePriv = False
    _AlterRoutinePriv = False
    _CreateUserPriv = False
    _EventPriv = False
    _TriggerPriv = False
    _CreateTablespacePriv = False
    _MaxQuestions = 0
    _MaxUpdates = 0
    _MaxConnections = 0
    _MaxUserConnections = 0
    _Plugin = String.Empty
    _AuthenticationString = String.Empty
  End Sub

  ''' <summary>
  ''' Clears first, then reads the owner's row from mysql.user and keeps only the current row. If no
  ''' row matches, every field keeps the value Clear gave it and every privilege reads False. The
  ''' query is closed before InitList, so the shared query is free for the next holder. InitList
  ''' then copies the new flag values into the indexed list.
  ''' </summary>
  Public Sub Refresh()
    Clear()

    Query.Clear()
    Query.SQL.AppendLine("select")
    Query.SQL.AppendLine(" Host")
    Query.SQL.AppendLine(",User")
    Query.SQL.AppendLine(",Password")
    Query.SQL.AppendLine(",Select_priv")
    Query.SQL.AppendLine(",Insert_priv")
    Query.SQL.AppendLine(",Update_priv")
    Query.SQL.AppendLine(",Delete_priv")
    Query.SQL.AppendLine(",Create_priv")
    Query.SQL.AppendLine(",Drop_priv")
    Query.SQL.AppendLine(",Reload_priv")
    Query.SQL.AppendLine(",Shutdown_priv")
    Query.SQL.AppendLine(",Process_priv")
    Query.SQL.AppendLine(",File_priv")
    Query.SQL.AppendLine(",Grant_priv")
    Query.SQL.AppendLine(",References_priv")
    Query.SQL.AppendLine(",Index_priv")
    Query.SQL.AppendLine(",Alter_priv")
    Query.SQL.AppendLine(",Show_db_priv")
    Query.SQL.AppendLine(",Super_priv")
    Query.SQL.AppendLine(",Create_tmp_table_priv")
    Query.SQL.AppendLine(",Lock_tables_priv")
    Query.SQL.AppendLine(",Execute_priv")
    Query.SQL.AppendLine(",Repl_slave_priv")
    Query.SQL.AppendLine(",Repl_client_priv")
    Query.SQL.AppendLine(",Create_view_priv")
    Query.SQL.AppendLine(",Show_view_priv")
    Query.SQL.AppendLine(",Create_routine_priv")
    Query.SQL.AppendLine(",Alter_routine_priv")
    Query.SQL.AppendLine(",Create_user_priv")
    Query.SQL.AppendLine(",Event_priv")
    Query.SQL.AppendLine(",Trigger_priv")
    Query.SQL.AppendLine(",Create_tablespace_priv")
    Query.SQL.AppendLine(",max_questions")
    Query.SQL.AppendLine(",max_updates")
    Query.SQL.AppendLine(",max_connections")
    Query.SQL.AppendLine(",max_user_connections")
    Query.SQL.AppendLine(",plugin")
    Query.SQL.AppendLine(",authentication_string")
    Query.SQL.AppendLine("from")
    Query.SQL.AppendLine(" mysql.user")
    Query.SQL.AppendLine("where")
    ' ?host and ?user are named parameters. The DeclareAndSet calls below give them their values,
    ' so the host and user text is not pasted into the SQL.
    Query.SQL.AppendLine("host=?host")
    Query.SQL.AppendLine("and user=?user")
    Query.DeclareAndSet("host", _Owner.Host)
    Query.DeclareAndSet("user", _Owner.UserName)
    Query.Execute()
    ' Eof is already true when no row matches this host and user. In that case the defaults set by
    ' Clear stand.
    If Not Query.Eof Then
      _Password = Query.FieldAsString("Password")
      ' Each privilege column is an enum of 'N' or 'Y'. Equals("Y") is a case-sensitive ordinal
      ' comparison, so "Y" gives True and "N", or any other text, gives False.
      _SelectPriv = Query.FieldAsString("Select_priv").Equals("Y")
      _InsertPriv = Query.FieldAsString("Insert_priv").Equals("Y")
      _UpdatePriv = Query.FieldAsString("Update_priv").Equals("Y")
      _DeletePriv = Query.FieldAsString("Delete_priv").Equals("Y")
      _CreatePriv = Query.FieldAsString("Create_priv").Equals("Y")
      _DropPriv = Query.FieldAsString("Drop_priv").Equals("Y")
      _ReloadPriv = Query.FieldAsString("Reload_priv").Equals("Y")
      _ShutdownPriv = Query.FieldAsString("Shutdown_priv").Equals("Y")
      _ProcessPriv = Query.FieldAsString("Process_priv").Equals("Y")
      _FilePriv = Query.FieldAsString("File_priv").Equals("Y")
      _GrantPriv = Query.FieldAsString("Grant_priv").Equals("Y")
      _ReferencesPriv = Query.FieldAsString("References_priv").Equals("Y")
      _IndexPriv = Query.FieldAsString("Index_priv").Equals("Y")
      _AlterPriv = Query.FieldAsString("Alter_priv").Equals("Y")
      _ShowDbPriv = Query.FieldAsString("Show_db_priv").Equals("Y")
      _SuperPriv = Query.FieldAsString("Super_priv").Equals("Y")
      _CreateTmpTablePriv = Query.FieldAsString("Create_tmp_table_priv").Equals("Y")
      _LockTablesPriv = Query.FieldAsString("Lock_tables_priv").Equals("Y")
      _ExecutePriv = Query.FieldAsString("Execute_priv").Equals("Y")
      _ReplSlavePriv = Query.FieldAsString("Repl_slave_priv").Equals("Y")
      _ReplClientPriv = Query.FieldAsString("Repl_client_priv").Equals("Y")
      _CreateViewPriv = Query.FieldAsString("Create_view_priv").Equals("Y")
      _ShowViewPriv = Query.FieldAsString("Show_view_priv").Equals("Y")
      _CreateRoutinePriv = Query.FieldAsString("Create_routine_priv").Equals("Y")
      _AlterRoutinePriv = Query.FieldAsString("Alter_routine_priv").Equals("Y")
      _CreateUserPriv = Query.FieldAsString("Create_user_priv").Equals("Y")
      _EventPriv = Query.FieldAsString("Event_priv").Equals("Y")
      _TriggerPriv = Query.FieldAsString("Trigger_priv").Equals("Y")
      _CreateTablespacePriv = Query.FieldAsString("Create_tablespace_priv").Equals("Y")
      ' CInt converts the text form of each limit. For example "0" becomes 0, meaning no limit is
      ' set.
      _MaxQuestions = CInt(Query.FieldAsString("max_questions"))
      _MaxUpdates = CInt(Query.FieldAsString("max_updates"))
      _MaxConnections = CInt(Query.FieldAsString("max_connections"))
      _MaxUserConnections = CInt(Query.FieldAsString("max_user_connections"))
      _Plugin = Query.FieldAsString("plugin")
      _AuthenticationString = Query.FieldAsString("authentication_string")
    End If
    Query.Close()
    ' Rebuilds the list only after every field is assigned, so Privs(i) matches the new values.
    InitList()
  End Sub

  ''' <summary>
  ''' The index follows the order InitList adds the flags, from 0 for Select to 28 for Create
  ''' Tablespace. For example Privs(10) is the Grant flag and PrivName(10) is "Grant". An index
  ''' outside 0 to 28 throws ArgumentOutOfRangeException from the List.
  ''' </summary>
  Default Public ReadOnly Property Privs(Index As Integer) As Boolean
    Get
      Return _PrivList(Index)
    End Get
  End Property

  Public ReadOnly Property PrivCount As Integer
    Get
      Return _PrivList.Count
    End Get
  End Property

  ''' <summary>
  ''' Gives a display name for each Privs index and must keep the same order as InitList. Adding a
  ''' privilege means adding it in both places, or names and values drift apart. An index outside 0
  ''' to 28 throws IndexOutOfRangeException, a different exception from the one Privs throws.
  ''' </summary>
  Public ReadOnly Property PrivName(Index As Integer) As String
    Get
      Select Case Index
        Case 0 : Return "Select"
        Case 1 : Return "Insert"
        Case 2 : Return "Update"
        Case 3 : Return "Delete"
        Case 4 : Return "Create"
        Case 5 : Return "Drop"
        Case 6 : Return "Reload"
        Case 7 : Return "Shutdown"
        Case 8 : Return "Process"
        Case 9 : Return "File"
        Case 10 : Return "Grant"
        Case 11 : Return "References"
        Case 12 : Return "Index"
        Case 13 : Return "Alter"
        Case 14 : Return "ShowDb"
        Case 15 : Return "Super"
        Case 16 : Return "Create Tmp Table"
        Case 17 : Return "Lock Tables"
        Case 18 : Return "Execute"
        Case 19 : Return "Repl Slave"
        Case 20 : Return "Repl Client"
        Case 21 : Return "Create View"
        Case 22 : Return "Show View"
        Case 23 : Return "Create Routine"
        Case 24 : Return "Alter Routine"
        Case 25 : Return "Create User"
        Case 26 : Return "Event"
        Case 27 : Return "Trigger"
        Case 28 : Return "Create Tablespace"
        Case Else : Throw New IndexOutOfRangeException()
      End Select
    End Get
  End Property

  ''' <summary>
  ''' The order of the Add calls is the index contract that PrivName and every caller of Privs
  ''' depend on.
  ''' </summary>
  Private Sub InitList()
    _PrivList.Clear()
    _PrivList.Add(_SelectPriv)
    _PrivList.Add(_InsertPriv)
    _PrivList.Add(_UpdatePriv)
    _PrivList.Add(_DeletePriv)
    _PrivList.Add(_CreatePriv)
    _PrivList.Add(_DropPriv)
    _PrivList.Add(_ReloadPriv)
    _PrivList.Add(_ShutdownPriv)
    _PrivList.Add(_ProcessPriv)
    _PrivList.Add(_FilePriv)
    _PrivList.Add(_GrantPriv)
    _PrivList.Add(_ReferencesPriv)
    _PrivList.Add(_IndexPriv)
    _PrivList.Add(_AlterPriv)
    _PrivList.Add(_ShowDbPriv)
    _PrivList.Add(_SuperPriv)
    _PrivList.Add(_CreateTmpTablePriv)
    _PrivList.Add(_LockTablesPriv)
    _PrivList.Add(_ExecutePriv)
    _PrivList.Add(_ReplSlavePriv)
    _PrivList.Add(_ReplClientPriv)
    _PrivList.Add(_CreateViewPriv)
    _PrivList.Add(_ShowViewPriv)
    _PrivList.Add(_CreateRoutinePriv)
    _PrivList.Add(_AlterRoutinePriv)
    _PrivList.Add(_CreateUserPriv)
    _PrivList.Add(_EventPriv)
    _PrivList.Add(_TriggerPriv)
    _PrivList.Add(_CreateTablespacePriv)
  End Sub

  ''' <summary>
  ''' An empty password gives False. Call Clear or Refresh first, because _Password is Nothing
  ''' before then.
  ''' </summary>
  Public ReadOnly Property HasPassword As Boolean
    Get
      Return _Password.Length > 0
    End Get
  End Property

  Public ReadOnly Property SelectPriv As Boolean
    Get
      Return _SelectPriv
    End Get
  End Property

  Public ReadOnly Property InsertPriv As Boolean
    Get
      Return _InsertPriv
    End Get
  End Property

  Public ReadOnly Property UpdatePriv As Boolean
    Get
      Return _UpdatePriv
    End Get
  End Property

  Public ReadOnly Property DeletePriv As Boolean
    Get
      Return _DeletePriv
    End Get
  End Property

  Public ReadOnly Property CreatePriv As Boolean
    Get
      Return _CreatePriv
    End Get
  End Property

  Public ReadOnly Property DropPriv As Boolean
    Get
      Return _DropPriv
    End Get
  End Property

  Public ReadOnly Property ReloadPriv As Boolean
    Get
      Return _ReloadPriv
    End Get
  End Property

  Public ReadOnly Property ShutdownPriv As Boolean
    Get
      Return _ShutdownPriv
    End Get
  End Property

  Public ReadOnly Property ProcessPriv As Boolean
    Get
      Return _ProcessPriv
    End Get
  End Property

  Public ReadOnly Property FilePriv As Boolean
    Get
      Return _FilePriv
    End Get
  End Property

  Public ReadOnly Property GrantPriv As Boolean
    Get
      Return _GrantPriv
    End Get
  End Property

  Public ReadOnly Property ReferencesPriv As Boolean
    Get
      Return _ReferencesPriv
    End Get
  End Property

  Public ReadOnly Property IndexPriv As Boolean
    Get
      Return _IndexPriv
    End Get
  End Property

  Public ReadOnly Property AlterPriv As Boolean
    Get
      Return _AlterPriv
    End Get
  End Property

  Public ReadOnly Property ShowDbPriv As Boolean
    Get
      Return _ShowDbPriv
    End Get
  End Property

  Public ReadOnly Property SuperPriv As Boolean
    Get
      Return _SuperPriv
    End Get
  End Property

  Public ReadOnly Property CreateTmpTablePriv As Boolean
    Get
      Return _CreateTmpTablePriv
    End Get
  End Property

  Public ReadOnly Property LockTablesPriv As Boolean
    Get
      Return _LockTablesPriv
    End Get
  End Property

  Public ReadOnly Property ExecutePriv As Boolean
    Get
      Return _ExecutePriv
    End Get
  End Property

  Public ReadOnly Property ReplSlavePriv As Boolean
    Get
      Return _ReplSlavePriv
    End Get
  End Property

  Public ReadOnly Property ReplClientPriv As Boolean
    Get
      Return _ReplClientPriv
    End Get
  End Property

  Public ReadOnly Property CreateViewPriv As Boolean
    Get
      Return _CreateViewPriv
    End Get
  End Property

  Public ReadOnly Property ShowViewPriv As Boolean
    Get
      Return _ShowViewPriv
    End Get
  End Property

  Public ReadOnly Property CreateRoutinePriv As Boolean
    Get
      Return _CreateRoutinePriv
    End Get
  End Property

  Public ReadOnly Property AlterRoutinePriv As Boolean
    Get
      Return _AlterRoutinePriv
    End Get
  End Property

  Public ReadOnly Property CreateUserPriv As Boolean
    Get
      Return _CreateUserPriv
    End Get
  End Property

  Public ReadOnly Property EventPriv As Boolean
    Get
      Return _EventPriv
    End Get
  End Property

  Public ReadOnly Property TriggerPriv As Boolean
    Get
      Return _TriggerPriv
    End Get
  End Property

  Public ReadOnly Property CreateTableSpacePriv As Boolean
    Get
      Return _CreateTablespacePriv
    End Get
  End Property

  Public ReadOnly Property MaxQuestions As Integer
    Get
      Return _MaxQuestions
    End Get
  End Property

  Public ReadOnly Property MaxUpdates As Integer
    Get
      Return _MaxUpdates
    End Get
  End Property

  Public ReadOnly Property MaxConnections As Integer
    Get
      Return _MaxConnections
    End Get
  End Property

  Public ReadOnly Property MaxUserConnections As Integer
    Get
      Return _MaxUserConnections
    End Get
  End Property

  Public ReadOnly Property Plugin As String
    Get
      Return _Plugin
    End Get
  End Property

  Public ReadOnly Property AuthenticationString As String
    Get
      Return _AuthenticationString
    End Get
  End Property

  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only the privilege list is cleared. The query belongs to the owning TMyUser, which disposes
    ' it. The disposing argument is not used.
    If Not Me.disposedValue Then
      _PrivList.Clear()
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

''' <summary>
''' Holds one mysql.procs_priv grant joined with the routine's information_schema data. Only
''' TMyProcPrivilegesList.Refresh fills it, through the Friend fields.
''' </summary>
Public Class TMyProcPrivileges

  Friend _RoutineName As String
  Friend _RoutineType As String
  Friend _Grantor As String
  Friend _ProcPriv As String
  Friend _Timestamp As DateTime
  Friend _RoutineComment As String
  Friend _Created As DateTime
  Friend _LastAltered As DateTime
  Friend _Db As String

  Public ReadOnly Property RoutineComment As String
    Get
      Return _RoutineComment
    End Get
  End Property

  Public ReadOnly Property Created As DateTime
    Get
      Return _Created
    End Get
  End Property

  Public ReadOnly Property LastAltered As DateTime
    Get
      Return _LastAltered
    End Get
  End Property

  Public ReadOnly Property Db As String
    Get
      Return _Db
    End Get
  End Property

  ''' <summary>
  ''' Proc_priv is a comma-separated set, and each flag is a case-sensitive substring test on it.
  ''' For example "Execute,Alter Routine" gives ExecutePriv and AlterRoutinePriv True, and GrnatPriv
  ''' False.
  ''' </summary>
  Public ReadOnly Property ExecutePriv As Boolean
    Get
      Return _ProcPriv.Contains("Execute")
    End Get
  End Property

  Public ReadOnly Property AlterRoutinePriv As Boolean
    Get
      Return _ProcPriv.Contains("Alter Routine")
    End Get
  End Property

  Public ReadOnly Property GrnatPriv As Boolean
    Get
      Return _ProcPriv.Contains("Grant")
    End Get
  End Property

  Public ReadOnly Property RoutineName As String
    Get
      Return _RoutineName
    End Get
  End Property

  Public ReadOnly Property RoutineType As String
    Get
      Return _RoutineType
    End Get
  End Property

  Public ReadOnly Property Grantor As String
    Get
      Return _Grantor
    End Get
  End Property

  Public ReadOnly Property ProcPriv As String
    Get
      Return _ProcPriv
    End Get
  End Property

  Public ReadOnly Property Timestamp As DateTime
    Get
      Return _Timestamp
    End Get
  End Property

End Class

''' <summary>
''' Lists every routine-level grant of the owner's host and user. The rows are filled by Refresh and
''' read through Items and Count.
''' </summary>
Public Class TMyProcPrivilegesList
  Implements IDisposable

  Public ReadOnly Property Host As String
    Get
      Return _Owner.Host
    End Get
  End Property

  Public ReadOnly Property User As String
    Get
      Return _Owner.UserName
    End Get
  End Property

  Private _Owner As TMyUser
  Private _List As New List(Of TMyProcPrivileges)

  Public Sub New(AOwner As TMyUser)
    _Owner = AOwner
  End Sub

  Private ReadOnly Property Query As TMyQuery
    Get
      Return _Owner.Query
    End Get
  End Property

  Default Public ReadOnly Property Items(Index As Integer) As TMyProcPrivileges
    Get
      Return _List(Index)
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return _List.Count
    End Get
  End Property

  ''' <summary>
  ''' Empties the list first, so after a Refresh it holds only the current grants. When no rows
  ''' match, the list stays empty. The where clause fixes host and user, so the order by sorts in
  ''' effect by Db, routine name and routine type.
  ''' </summary>
  Public Sub Refresh()
    _List.Clear()

    Query.Clear()
    Query.SQL.AppendLine("select")
    Query.SQL.AppendLine(" p.Host")
    Query.SQL.AppendLine(",p.Db")
    Query.SQL.AppendLine(",p.User")
    Query.SQL.AppendLine(",p.Routine_name")
    Query.SQL.AppendLine(",p.Routine_type")
    Query.SQL.AppendLine(",p.Grantor")
    Query.SQL.AppendLine(",p.Proc_priv")
    Query.SQL.AppendLine(",p.Timestamp")
    Query.SQL.AppendLine(",r.CREATED")
    Query.SQL.AppendLine(",r.LAST_ALTERED")
    Query.SQL.AppendLine(",r.ROUTINE_COMMENT")
    Query.SQL.AppendLine("from")
    Query.SQL.AppendLine("  mysql.procs_priv p")
    ' The inner join keeps only grants whose routine still appears in information_schema.routines,
    ' matched on schema, name and type. A grant on a dropped routine is left out of the list.
    Query.SQL.AppendLine("inner join information_schema.routines r on(p.Db=r.routine_schema and p.Routine_name=r.routine_name and p.Routine_type=r.routine_type)")
    Query.SQL.AppendLine("where")
    Query.SQL.AppendLine("p.host=?host")
    Query.SQL.AppendLine("and p.user=?user")
    Query.SQL.AppendLine("order by")
    Query.SQL.AppendLine(" p.Host")
    Query.SQL.AppendLine(",p.Db")
    Query.SQL.AppendLine(",p.User")
    Query.SQL.AppendLine(",p.Routine_name")
    Query.SQL.AppendLine(",p.Routine_type")
    Query.DeclareAndSet("host", _Owner.Host)
    Query.DeclareAndSet("user", _Owner.UserName)
    Query.Execute()
    ' Every row gets a new TMyProcPrivileges, so the objects from an earlier Refresh are not
    ' changed. A caller that keeps one holds the old values.
    Do Until Query.Eof
      Dim pp As New TMyProcPrivileges()
      pp._Db = Query.FieldAsString("Db")
      pp._RoutineName = Query.FieldAsString("Routine_name")
      pp._RoutineType = Query.FieldAsString("Routine_type")
      pp._Grantor = Query.FieldAsString("Grantor")
      pp._ProcPriv = Query.FieldAsString("Proc_priv")
      pp._Timestamp = Query.FieldAsDateTime("Timestamp")
      pp._RoutineComment = Query.FieldAsString("routine_comment")
      pp._Created = Query.FieldAsDateTime("created")
      pp._LastAltered = Query.FieldAsDateTime("last_altered")
      _List.Add(pp)
      Query.MoveNext()
    Loop
    Query.Close()
  End Sub

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      ' Only the list is emptied. The row objects hold no resources, and the shared query is
      ' disposed by the owner.
      _List.Clear()
    End If
    Me.disposedValue = True
  End Sub


  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

''' <summary>
''' Holds one mysql.tables_priv grant joined with the table's engine, comment and times from
''' information_schema.tables. TMyTablePrivilegesList.Refresh fills it.
''' </summary>
Public Class TMyTablePrivileges

  Friend _DB As String
  Friend _TableName As String
  Friend _Grantor As String
  Friend _Timestamp As DateTime
  Friend _TablePriv As String
  Friend _ColumnPriv As String
  Friend _Engine As String
  Friend _TableComment As String
  Friend _CreateTime As DateTime
  Friend _UpdateTime As DateTime
  Friend _SelectPriv As Boolean
  Friend _InsertPriv As Boolean
  Friend _UpdatePriv As Boolean
  Friend _DeletePriv As Boolean
  Friend _CreatePriv As Boolean
  Friend _DropPriv As Boolean
  Friend _GrantPriv As Boolean
  Friend _ReferencesPriv As Boolean
  Friend _IndexPriv As Boolean
  Friend _AlterPriv As Boolean

  ''' <summary>
  ''' Table_priv is a comma-separated set of rights. Each property tests for its word as a
  ''' case-sensitive substring of that set; CreatePriv matches the whole entry, since Create View
  ''' also holds the word.
  ''' </summary>
  Public ReadOnly Property SelectPriv As Boolean
    Get
      Return _TablePriv.Contains("Select")
    End Get
  End Property

  Public ReadOnly Property InsertPriv As Boolean
    Get
      Return _TablePriv.Contains("Insert")
    End Get
  End Property

  Public ReadOnly Property UpdatePriv As Boolean
    Get
      Return _TablePriv.Contains("Update")
    End Get
  End Property

  Public ReadOnly Property DeletePriv As Boolean
    Get
      Return _TablePriv.Contains("Delete")
    End Get
  End Property

  Public ReadOnly Property CreatePriv As Boolean
    Get
      ' Split breaks the set into whole entries, and Contains compares each entry in full. For
      ' "Select,Create View" the entries are "Select" and "Create View", and neither equals
      ' "Create", so the result is False. A substring test on the same text would give True.
      Return Split(_TablePriv, ",").Contains("Create")
    End Get
  End Property

  Public ReadOnly Property DropPriv As Boolean
    Get
      Return _TablePriv.Contains("Drop")
    End Get
  End Property

  Public ReadOnly Property GrantPriv As Boolean
    Get
      Return _TablePriv.Contains("Grant")
    End Get
  End Property

  Public ReadOnly Property ReferencesPriv As Boolean
    Get
      Return _TablePriv.Contains("References")
    End Get
  End Property

  Public ReadOnly Property IndexPriv As Boolean
    Get
      Return _TablePriv.Contains("Index")
    End Get
  End Property

  Public ReadOnly Property AlterPriv As Boolean
    Get
      Return _TablePriv.Contains("Alter")
    End Get
  End Property

  Public ReadOnly Property Engine As String
    Get
      Return _Engine
    End Get
  End Property

  Public ReadOnly Property TableComment As String
    Get
      Return _TableComment
    End Get
  End Property

  Public ReadOnly Property CreateTime As DateTime
    Get
      Return _CreateTime
    End Get
  End Property

  Public ReadOnly Property UpdateTime As DateTime
    Get
      Return _UpdateTime
    End Get
  End Property

  Public ReadOnly Property DB As String
    Get
      Return Me._DB
    End Get
  End Property

  Public ReadOnly Property TableName As String
    Get
      Return Me._TableName
    End Get
  End Property

  Public ReadOnly Property Grantor As String
    Get
      Return Me._Grantor
    End Get
  End Property

  Public ReadOnly Property Timestamp As DateTime
    Get
      Return Me._Timestamp
    End Get
  End Property

  Public ReadOnly Property TablePriv As String
    Get
      Return Me._TablePriv
    End Get
  End Property

  Public ReadOnly Property ColumnPriv As String
    Get
      Return Me._ColumnPriv
    End Get
  End Property

End Class

''' <summary>
''' Lists the owner's table-level grants, and also collects each distinct schema name among them.
''' </summary>
Public Class TMyTablePrivilegesList
  Implements IDisposable

  Public ReadOnly Property Host As String
    Get
      Return _Owner.Host
    End Get
  End Property

  Public ReadOnly Property User As String
    Get
      Return _Owner.UserName
    End Get
  End Property

  Private _Owner As TMyUser
  Private _List As New List(Of TMyTablePrivileges)
  ''' <summary>
  ''' Holds each Db value once, in the order first seen. Because Refresh sorts by Db, this order
  ''' follows the server's sort.
  ''' </summary>
  Private _SchemaList As New List(Of String)

  ''' <summary>
  ''' This is the default property, so list(i) returns a schema name and not a grant. To reach a
  ''' grant, use Items(i).
  ''' </summary>
  Default Public ReadOnly Property Schemas(Index As Integer) As String
    Get
      Return _SchemaList(Index)
    End Get
  End Property

  Public ReadOnly Property SchemaCount As Integer
    Get
      Return _SchemaList.Count
    End Get
  End Property

  Public Sub New(AOwner As TMyUser)
    _Owner = AOwner
  End Sub

  Private ReadOnly Property Query As TMyQuery
    Get
      Return _Owner.Query
    End Get
  End Property

  Public ReadOnly Property Items(Index As Integer) As TMyTablePrivileges
    Get
      Return _List(Index)
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return _List.Count
    End Get
  End Property

  ''' <summary>
  ''' Clears both lists, then fills them from a single pass over the sorted result. With no matching
  ''' rows, both lists stay empty.
  ''' </summary>
  Public Sub Refresh()
    _List.Clear()
    _SchemaList.Clear()

    Query.Clear()
    Query.SQL.AppendLine("select")
    Query.SQL.AppendLine(" p.Db")
    Query.SQL.AppendLine(",p.Table_name")
    Query.SQL.AppendLine(",p.Grantor")
    Query.SQL.AppendLine(",p.Timestamp")
    Query.SQL.AppendLine(",p.Table_priv")
    Query.SQL.AppendLine(",p.Column_priv")
    Query.SQL.AppendLine(",t.table_comment")
    Query.SQL.AppendLine(",t.engine")
    Query.SQL.AppendLine(",t.create_time")
    Query.SQL.AppendLine(",t.update_time")
    Query.SQL.AppendLine("from")
    Query.SQL.AppendLine(" mysql.tables_priv p")
    ' The inner join drops grants on tables that no longer appear in information_schema.tables.
    Query.SQL.AppendLine("inner join information_schema.tables t on(p.Db=t.table_schema and p.Table_name=t.table_name)")
    Query.SQL.AppendLine("where")
    ' host and user are not qualified here. They can only refer to mysql.tables_priv, because
    ' information_schema.tables has no columns by those names.
    Query.SQL.AppendLine("host=?host")
    Query.SQL.AppendLine("and user=?user")
    Query.SQL.AppendLine("order by")
    Query.SQL.AppendLine(" Db")
    Query.SQL.AppendLine(",Table_name")
    Query.DeclareAndSet("host", _Owner.Host)
    Query.DeclareAndSet("user", _Owner.UserName)
    Query.Execute()
    Do Until Query.Eof
      Dim tp As New TMyTablePrivileges()
      tp._DB = Query.FieldAsString("DB")
      tp._TableName = Query.FieldAsString("Table_name")
      tp._Grantor = Query.FieldAsString("Grantor")
      tp._Timestamp = Query.FieldAsDateTime("Timestamp")
      tp._TablePriv = Query.FieldAsString("Table_priv")
      tp._ColumnPriv = Query.FieldAsString("Column_priv")
      tp._TableComment = Query.FieldAsString("table_comment")
      tp._Engine = Query.FieldAsString("engine")
      tp._CreateTime = Query.FieldAsDateTime("create_time")
      tp._UpdateTime = Query.FieldAsDateTime("update_time")
      _List.Add(tp)
      ' Contains is a linear, case-sensitive check. Since rows arrive sorted by Db, repeats come
      ' in a run. For example, Db values a, a, b give the schema list a, b.
      If Not _SchemaList.Contains(tp.DB) Then _SchemaList.Add(tp.DB)
      Query.MoveNext()
    Loop
    Query.Close()
  End Sub

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      _List.Clear()
    End If
    Me.disposedValue = True
  End Sub


  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

''' <summary>
''' Stands for one host and user pair. It owns the query and the five privilege holders that read
''' through it. The identity fields are set by TMyUserList after the object is built.
''' </summary>
Public Class TMyUser
  Implements IDisposable

  ''' <summary>
  ''' Each user has its own query, separate from the user list's query and from other users'
  ''' queries. All five holders of this user share it.
  ''' </summary>
  Private _Query As New TMyQuery
  Friend ReadOnly Property Query As TMyQuery
    Get
      Return _Query
    End Get
  End Property

  ''' <summary>
  ''' TMyUserList.Refresh sets these after construction. The holders read them through the owner at
  ''' the moment their Refresh runs, so they always bind the current values.
  ''' </summary>
  Friend _UserName As String
  Friend _Host As String

  Private _GlobalPrivs As TMyGlobalPrivileges
  Private _TablePrivs As TMyTablePrivilegesList
  Private _ColumnPrivs As TMyColumnPrivilegesList
  Private _DatabasePrivs As TMyDatabasePrivilegesList
  Private _ProcPrivs As TMyProcPrivilegesList

  ''' <summary>
  ''' Runs the five holders one at a time, because they share one query. If one of them throws, the
  ''' holders after it keep their earlier data.
  ''' </summary>
  Public Sub Refresh()
    _GlobalPrivs.Refresh()
    _TablePrivs.Refresh()
    _ColumnPrivs.Refresh()
    _DatabasePrivs.Refresh()
    _ProcPrivs.Refresh()
  End Sub

  ''' <summary>
  ''' The session is given to the query before any holder is created, and each holder keeps Me as
  ''' its owner. UserName and Host stay Nothing until the list assigns them.
  ''' </summary>
  Public Sub New(AConnection As TMySession)
    _Query.Session = AConnection
    _GlobalPrivs = New TMyGlobalPrivileges(Me)
    _TablePrivs = New TMyTablePrivilegesList(Me)
    _ColumnPrivs = New TMyColumnPrivilegesList(Me)
    _DatabasePrivs = New TMyDatabasePrivilegesList(Me)
    _ProcPrivs = New TMyProcPrivilegesList(Me)
  End Sub

  Public ReadOnly Property GlobalPrivs As TMyGlobalPrivileges
    Get
      Return _GlobalPrivs
    End Get
  End Property

  Public ReadOnly Property TablePrivs As TMyTablePrivilegesList
    Get
      Return _TablePrivs
    End Get
  End Property

  Public ReadOnly Property ColumnPrivs As TMyColumnPrivilegesList
    Get
      Return _ColumnPrivs
    End Get
  End Property

  Public ReadOnly Property DatabasePrivs As TMyDatabasePrivilegesList
    Get
      Return _DatabasePrivs
    End Get
  End Property

  Public ReadOnly Property ProcPrivs As TMyProcPrivilegesList
    Get
      Return _ProcPrivs
    End Get
  End Property

  Public ReadOnly Property UserName As String
    Get
      Return _UserName
    End Get
  End Property

  Public ReadOnly Property Host As String
    Get
      Return _Host
    End Get
  End Property

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Disposes the five lists and the query they share. The flag makes a second Dispose do nothing.
    If Not Me.disposedValue Then
      _Query.Dispose()
      _GlobalPrivs.Dispose()
      _TablePrivs.Dispose()
      _ColumnPrivs.Dispose()
      _DatabasePrivs.Dispose()
      _ProcPrivs.Dispose()
    End If
    Me.disposedValue = True
  End Sub


  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


End Class

''' <summary>
''' Lists every user and host pair that appears in any of the five grant tables. It owns the TMyUser
''' objects it creates and disposes them with itself.
''' </summary>
Public Class TMyUserList
  Implements IDisposable

  Private _UserList As New List(Of TMyUser)
  ''' <summary>
  ''' This query is used only for the list. It is separate from the query each TMyUser gets,
  ''' although all of them share one session.
  ''' </summary>
  Private _Query As New TMyQuery

  Public Sub New(AConnection As TMySession)
    _Query.Session = AConnection
  End Sub

  Default Public ReadOnly Property Users(Index As Integer) As TMyUser
    Get
      Return _UserList(Index)
    End Get
  End Property
  Public ReadOnly Property Count As Integer
    Get
      Return _UserList.Count
    End Get
  End Property
  ''' <summary>
  ''' UNION removes duplicate rows, so a pair found in several grant tables appears once. A pair
  ''' that has grants but no mysql.user row is still listed. For example, ('app','%') in both
  ''' mysql.user and mysql.db gives one TMyUser. Rows are sorted by User, then Host.
  ''' </summary>
  Public Sub Refresh()
    _UserList.Clear()

    _Query.Clear()
    _Query.SQL.AppendLine("SELECT DISTINCT `User`, `Host` FROM `mysql`.`user`")
    _Query.SQL.AppendLine("UNION")
    _Query.SQL.AppendLine("SELECT DISTINCT `User`, `Host` FROM `mysql`.`db`")
    _Query.SQL.AppendLine("UNION")
    _Query.SQL.AppendLine("SELECT DISTINCT `User`, `Host` FROM `mysql`.`tables_priv`")
    _Query.SQL.AppendLine("UNION")
    _Query.SQL.AppendLine("SELECT DISTINCT `User`, `Host` FROM `mysql`.`columns_priv`")
    _Query.SQL.AppendLine("UNION")
    _Query.SQL.AppendLine("SELECT DISTINCT `User`, `Host` FROM `mysql`.`procs_priv`")
    _Query.SQL.AppendLine("ORDER BY")
    _Query.SQL.AppendLine(" `User` ASC")
    _Query.SQL.AppendLine(",`Host` ASC")

    _Query.Execute()
    Do Until _Query.Eof
      ' Each new user gets this list's session but its own TMyQuery. Its privilege holders are
      ' still empty here, so the caller must call the user's Refresh before reading them.
      Dim usr As New TMyUser(_Query.Session)
      usr._UserName = _Query.FieldAsString("User")
      usr._Host = _Query.FieldAsString("Host")
      _UserList.Add(usr)
      _Query.MoveNext()
    Loop
    _Query.Close()
  End Sub

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      ' Each user is disposed before the list is emptied, which also disposes every user's query
      ' and holders. Only after that is this list's own query disposed.
      _UserList.ForEach(Sub(u) u.Dispose())
      _UserList.Clear()
      _Query.Dispose()
    End If
    Me.disposedValue = True
  End Sub


  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
