''' <summary>
''' TMyUser help class of user privileges for databases
''' </summary>
''' <remarks></remarks>
Public Class TMyDatabasePrivilegesList
    Implements IDisposable
#Region "Members"
    ''' <summary>
    ''' The owner supplies the Host and UserName that filter the rows, and the TMyQuery that Refresh
    ''' uses.
    ''' </summary>
    Private _Owner As TMyUser
    ''' <summary>
    ''' Holds one entry per matching mysql.db row, sorted by Db. Refresh replaces the whole
    ''' contents, and it is empty until the first Refresh.
    ''' </summary>
    Private _List As New List(Of TMyDatabasePrivileges)
#End Region
#Region "Properties"
    ''' <summary>
    ''' The user Host.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' User Host.
    ''' </remarks>
    ReadOnly Property Host() As String
        Get
            Return _Owner.Host
        End Get
    End Property
    ''' <summary>
    ''' The user name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The user name.</remarks>
    ReadOnly Property User() As String
        Get
            Return _Owner.UserName
        End Get
    End Property
    ''' <summary>
    ''' Create the TMyDatabasePrivilegesList class
    ''' </summary>
    ''' <param name="AOwner">TMyUser AOwner parameter</param>
    ''' <remarks>Initializes a new instance of the TMyDatabasePrivilegesList</remarks>
    Public Sub New(ByVal AOwner As TMyUser)
        _Owner = AOwner
    End Sub
    ''' <summary>
    ''' Returns the owner's query object, so Refresh shares it with the owner and with any other
    ''' helper that uses it. Refresh wipes whatever SQL and result that query held.
    ''' </summary>
    Private ReadOnly Property Query() As TMyQuery
        Get
            Return _Owner.Query
        End Get
    End Property
    ''' <summary>
    ''' This is the default property, so list("sales") works. It scans the list in order and returns
    ''' the first entry whose DB equals the name exactly. For example, with only "sales" loaded,
    ''' "Sales" returns Nothing. It also returns Nothing before the first Refresh.
    ''' </summary>
    Default ReadOnly Property Items(ByVal ADatabaseName As String) As TMyDatabasePrivileges
        Get
            For Each currentItem As TMyDatabasePrivileges In _List
                If currentItem.DB.Equals(ADatabaseName) Then
                    Return currentItem
                End If
            Next
            Return Nothing
        End Get
    End Property
    ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property
#End Region
    Public Sub Refresh()
        ' The list is emptied before the query runs. If the query fails, the list stays empty
        ' rather than keeping stale entries.
        _List.Clear()
        Query.Clear()
        Query.SQL.AppendLine("select")
        Query.SQL.AppendLine(" Db")
        Query.SQL.AppendLine(",Select_priv")
        Query.SQL.AppendLine(",Insert_priv")
        Query.SQL.AppendLine(",Update_priv")
        Query.SQL.AppendLine(",Delete_priv")
        Query.SQL.AppendLine(",Create_priv")
        Query.SQL.AppendLine(",Drop_priv")
        Query.SQL.AppendLine(",Grant_priv")
        Query.SQL.AppendLine(",References_priv")
        Query.SQL.AppendLine(",Index_priv")
        Query.SQL.AppendLine(",Alter_priv")
        Query.SQL.AppendLine(",Create_tmp_table_priv")
        Query.SQL.AppendLine(",Lock_tables_priv")
        Query.SQL.AppendLine(",Create_view_priv")
        Query.SQL.AppendLine(",Show_view_priv")
        Query.SQL.AppendLine(",Create_routine_priv")
        Query.SQL.AppendLine(",Alter_routine_priv")
        Query.SQL.AppendLine(",Execute_priv")
        Query.SQL.AppendLine(",Event_priv")
        Query.SQL.AppendLine(",Trigger_priv")
        Query.SQL.AppendLine("from")
        Query.SQL.AppendLine(" mysql.db")
        Query.SQL.AppendLine("where")
        ' ?host and ?user are named parameters bound by DeclareAndSet below. The values are not
        ' pasted into the SQL text.
        Query.SQL.AppendLine("host=?host")
        Query.SQL.AppendLine("and user=?user")
        Query.SQL.AppendLine("order by")
        Query.SQL.AppendLine(" Db")
        ' Reads the owner's Host and UserName at call time. If the owner changes them later, the
        ' list keeps the old rows until Refresh runs again.
        Query.DeclareAndSet("host", _Owner.Host)
        Query.DeclareAndSet("user", _Owner.UserName)
        Query.Execute()
        ' Reads the current row and then moves on. Without MoveNext, Eof would never become true
        ' and the loop would not end.
        While Not Query.Eof
            Dim dbp As New TMyDatabasePrivileges
            dbp._DB = Query.FieldAsString("Db")
            ' Only the exact string "Y" gives True. For example, Select_priv "Y" and Insert_priv
            ' "N" give SelectPriv True and InsertPriv False. A lowercase "y" would also give
            ' False.
            dbp._SelectPriv = Query.FieldAsString("Select_priv").Equals("Y")
            dbp._InsertPriv = Query.FieldAsString("Insert_priv").Equals("Y")
            dbp._UpdatePriv = Query.FieldAsString("Update_priv").Equals("Y")
            dbp._DeletePriv = Query.FieldAsString("Delete_priv").Equals("Y")
            dbp._CreatePriv = Query.FieldAsString("Create_priv").Equals("Y")
            dbp._DropPriv = Query.FieldAsString("Drop_priv").Equals("Y")
            dbp._GrantPriv = Query.FieldAsString("Grant_priv").Equals("Y")
            dbp._ReferencesPriv = Query.FieldAsString("References_priv").Equals("Y")
            dbp._IndexPriv = Query.FieldAsString("Index_priv").Equals("Y")
            dbp._AlterPriv = Query.FieldAsString("Alter_priv").Equals("Y")
            dbp._CreateTmpTablePriv = Query.FieldAsString("Create_tmp_table_priv").Equals("Y")
            dbp._LockTablesPriv = Query.FieldAsString("Lock_tables_priv").Equals("Y")
            dbp._CreateViewPriv = Query.FieldAsString("Create_view_priv").Equals("Y")
            dbp._ShowViewPriv = Query.FieldAsString("Show_view_priv").Equals("Y")
            dbp._CreateRoutinePriv = Query.FieldAsString("Create_routine_priv").Equals("Y")
            dbp._AlterRoutinePriv = Query.FieldAsString("Alter_routine_priv").Equals("Y")
            dbp._ExecutePriv = Query.FieldAsString("Execute_priv").Equals("Y")
            dbp._EventPriv = Query.FieldAsString("Event_priv").Equals("Y")
            dbp._TriggerPriv = Query.FieldAsString("Trigger_priv").Equals("Y")
            _List.Add(dbp)
            Query.MoveNext()
        End While
        ' Closes the shared query after the last row, so the owner can use it again.
        Query.Close()
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes a second Dispose call do nothing. Only the list is cleared, and the
        ' owner's query is left untouched.
        If Not Me.disposedValue Then
            _List.Clear()
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Do not change this code.  Put clean up code  in above.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
