''' <summary>
''' TMyUser help class of user privileges for columns
''' </summary>
''' <remarks></remarks>
Public Class TMyColumnPrivilegesList
    Implements IDisposable
#Region "Members"
    Private _List As New List(Of TMyColumnPrivileges)
    Private _Owner As TMyUser
#End Region
#Region "Properties"
    ''' <summary>
    ''' The user Host.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Host() As String
        Get
            ' Host and User are read from the owner on every call, while Refresh uses the values
            ' current at the time it runs.
            Return _Owner.Host
        End Get
    End Property
    ''' <summary>
    ''' The user name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property User() As String
        Get
            Return _Owner.UserName
        End Get
    End Property
    ''' <summary>
    ''' Private TMyQuery help class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property Query() As TMyQuery
        Get
            ' This is the owner's shared TMyQuery. Refresh clears and reuses it, so it must not
            ' run while another reader of the same owner is using that query.
            Return _Owner.Query
        End Get
    End Property
    ''' <summary>
    ''' Returned TMyColumnPrivileges from the DefaultView collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Items(ByVal Index As Integer) As TMyColumnPrivileges
        Get
            ' Index is a zero-based position in the list. An out-of-range value throws
            ' ArgumentOutOfRangeException.
            Return _List(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returned count row list 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Create the TMyColumnPrivilegesList class
    ''' </summary>
    ''' <param name="AOwner">TMyUser AOwner parameter</param>
    ''' <remarks>Initializes a new instance of the TMyColumnPrivilegesList</remarks>
    Public Sub New(ByVal AOwner As TMyUser)
        _Owner = AOwner
    End Sub
    ''' <summary>
    ''' Refresh user privileges for columns
    ''' </summary>
    ''' <remarks>upadte user privileges</remarks>
    Public Sub Refresh()
        ' Clearing first makes each Refresh replace the list instead of appending to it.
        _List.Clear()
        Query.Clear()
        Query.SQL.AppendLine("select")
        Query.SQL.AppendLine(" p.Host")
        Query.SQL.AppendLine(",p.Db")
        Query.SQL.AppendLine(",p.User")
        Query.SQL.AppendLine(",p.Table_name")
        Query.SQL.AppendLine(",p.Column_name")
        Query.SQL.AppendLine(",p.Timestamp")
        Query.SQL.AppendLine(",p.Column_priv")
        Query.SQL.AppendLine(",c.column_type")
        Query.SQL.AppendLine(",c.column_comment")
        Query.SQL.AppendLine(",t.table_comment")
        Query.SQL.AppendLine(",t.engine")
        Query.SQL.AppendLine(",t.create_time")
        Query.SQL.AppendLine(",t.update_time")
        Query.SQL.AppendLine("from")
        Query.SQL.AppendLine(" mysql.columns_priv p")
        ' These are inner joins, so a grant whose table or column is no longer in
        ' information_schema is left out of the list.
        Query.SQL.AppendLine("inner join information_schema.tables t on(p.Db=t.table_schema and p.table_name=t.table_name)")
        Query.SQL.AppendLine("inner join information_schema.columns c on(p.Db=c.table_schema and p.table_name=c.table_name and p.column_name=c.column_name)")
        Query.SQL.AppendLine("where")
        ' Host and user are bound as parameters through DeclareAndSet below. They are matched
        ' exactly as stored, so the same user name at another host is not included.
        Query.SQL.AppendLine("p.Host=?host")
        Query.SQL.AppendLine("and p.User=?user")
        Query.SQL.AppendLine("order by")
        Query.SQL.AppendLine(" p.Db")
        Query.SQL.AppendLine(",p.Table_name")
        ' Rows are ordered by database, then table, then the column's position in the table, so
        ' Items follows table column order rather than name order.
        Query.SQL.AppendLine(",c.ORDINAL_POSITION")
        Query.DeclareAndSet("host", _Owner.Host)
        Query.DeclareAndSet("user", _Owner.UserName)
        Query.Execute()
        ' With no matching rows the loop does not run and Count stays 0.
        While Not Query.Eof
            Dim cp As New TMyColumnPrivileges
            cp._Db = Query.FieldAsString("Db")
            cp._TableName = Query.FieldAsString("Table_name")
            cp._ColumnName = Query.FieldAsString("Column_name")
            cp._Timestamp = Query.FieldAsDateTime("Timestamp")
            cp._ColumnPriv = Query.FieldAsString("Column_priv")
            cp._TableComment = Query.FieldAsString("table_comment")
            cp._Engine = Query.FieldAsString("engine")
            cp._CreateTime = Query.FieldAsDateTime("create_time")
            cp._UpdateTime = Query.FieldAsDateTime("update_time")
            cp._ColumnType = Query.FieldAsString("column_type")
            cp._ColumnComment = Query.FieldAsString("column_comment")
            _List.Add(cp)
            Query.MoveNext()
        End While
        Query.Close()
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _List.Clear()
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Do not change this code.  Put clean up code in above.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
