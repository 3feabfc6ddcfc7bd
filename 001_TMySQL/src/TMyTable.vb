''<summary>表です．</summary>
Public Class TMyTable
    Inherits TCustomMyObject
    Implements IHasColumns

#Region "行数と列の削除"
    ''<summary>テーブルの列を削除します．</summary>
    Public Sub DropColumn(ByVal AColumnName As String)
        ' The column name has each backtick doubled so it stays one quoted identifier. Schema and
        ' table come from DatabaseName and ObjectName, so this works before RefreshDefinition.
        Query.Clear()
        ' Query returns the same MyQuery object that every other method in this class uses, so
        ' this ALTER TABLE runs on that shared object.
        Query.SQL.Append("ALTER TABLE `").Append(DatabaseName).Append("`.`").Append(ObjectName).AppendLine("`")
        Query.SQL.Append(" DROP `").Append(Replace(AColumnName, "`", "``")).Append("`")
        ' Nothing cached is reloaded after the drop. Columns, ColumnCount and the definition
        ' fields keep their old values until RefreshColumn or RefreshAll runs.
        Query.Execute()
    End Sub
    ''<summary>テーブルの行数を返します．</summary>
    Public Function GetRowCount() As Integer Implements IHasColumns.GetRowCount
        ' Closing before Clear ends any result still open on the shared MyQuery, such as rows
        ' loaded by RefreshData, before the new SQL is built.
        MyQuery.Close()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("select")
        MyQuery.SQL.AppendLine(" count(*) as cnt")
        MyQuery.SQL.AppendLine("from")
        ' Counts every row of the table. Conditions, Limit and Offset are not applied, unlike in
        ' RefreshData.
        MyQuery.SQL.Append(" `").Append(DatabaseName).Append("`.`").Append(ObjectName).AppendLine("`")
        MyQuery.Execute()
        Try
            ' A count(*) query returns exactly one row, so the value is read without an Eof check.
            ' The Finally block closes MyQuery even if the read throws.
            Return MyQuery.FieldAsInteger("cnt")
        Finally
            MyQuery.Close()
        End Try
    End Function
#End Region

#Region "TCustomMyObjectの主要プロパティ"
    ''' <summary>
    ''' The collection this table belongs to. RefreshTrigger passes it as the owner of each
    ''' TMyTrigger it creates.
    ''' </summary>
    Friend _Owner As TCustomMyObjects
    ''' <summary>
    ''' Built once in the constructor around this table. RefreshColumn reloads this same object
    ''' through its Refresh method rather than replacing it.
    ''' </summary>
    Friend _Columns As TMyTableColumns
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)
        Me._Owner = AOwner
        Me._Columns = New TMyTableColumns(Me)
    End Sub
    ''<summary>テーブルのオブジェクト定義SQLを返します．</summary>
    Public Overrides ReadOnly Property Source As String Implements IHasColumns.Source
        Get
            Me.MyQuery.Clear()
            ' SHOW CREATE TABLE returns one row whose Create Table column holds the full
            ' statement. The getter runs this query on every read, so nothing is cached.
            Me.MyQuery.SQL.AppendLine("show create table `" & Me.DatabaseName & "`.`" & Me.ObjectName & "`")
            Me.MyQuery.Execute()
            Try
                If Not Me.MyQuery.Eof Then
                    Return Me.MyQuery.FieldAsString("create table")
                End If
                ' If no row came back, a bare Exception is raised. The Finally block still closes
                ' MyQuery.
                Throw New Exception
            Finally
                Me.MyQuery.Close()
            End Try
        End Get
    End Property
#End Region

#Region "テーブル定義 information_schema.tables"
    ''' <summary>
    ''' These fields hold one row of information_schema.tables and are written only by
    ''' RefreshDefinition. Until it runs, or when it finds no matching table, they keep their
    ''' defaults or their previous values.
    ''' </summary>
    Friend _TableCatalog As String
    Friend _TableSchema As String
    Friend _TableName As String
    Friend _TableType As String
    Friend _Engine As String
    Friend _Version As Integer
    Friend _RowFormat As String
    Friend _TableRows As Integer
    Friend _AvgRowLength As Integer
    Friend _DataLength As Integer
    ''' <summary>
    ''' Declared Long because RefreshDefinition reads max_data_length as text and converts it with
    ''' Val, which leaves room for sizes beyond Integer range.
    ''' </summary>
    Friend _MaxDataLength As Long
    Friend _IndexLength As Integer
    Friend _DataFree As Integer
    Friend _AutoIncrement As Integer
    Friend _CreateTime As DateTime
    Friend _UpdateTime As DateTime
    Friend _CheckTime As DateTime
    Friend _TableCollation As String
    Friend _Checksum As Integer
    Friend _CreateOptions As String
    Friend _TableComment As String
    Public ReadOnly Property TableCatalog As String
        Get
            Return Me._TableCatalog
        End Get
    End Property
    ''' <summary>
    ''' TableSchema and TableName come from the loaded definition, not from the constructor.
    ''' RefreshTrigger binds them as its query parameters.
    ''' </summary>
    Public ReadOnly Property TableSchema As String Implements IHasColumns.TableSchema
        Get
            Return Me._TableSchema
        End Get
    End Property
    Public ReadOnly Property TableName As String Implements IHasColumns.TableName
        Get
            Return Me._TableName
        End Get
    End Property
    Public ReadOnly Property TableType As String
        Get
            Return Me._TableType
        End Get
    End Property
    Public ReadOnly Property Engine As String
        Get
            Return Me._Engine
        End Get
    End Property
    Public ReadOnly Property Version As Integer
        Get
            Return Me._Version
        End Get
    End Property
    Public ReadOnly Property RowFormat As String
        Get
            Return Me._RowFormat
        End Get
    End Property
    ''' <summary>
    ''' Copied from information_schema, where engines such as InnoDB report only an estimate.
    ''' GetRowCount gives the exact figure at the cost of a full count(*).
    ''' </summary>
    Public ReadOnly Property TableRows As Integer
        Get
            Return Me._TableRows
        End Get
    End Property
    Public ReadOnly Property AvgRowLength As Integer
        Get
            Return Me._AvgRowLength
        End Get
    End Property
    Public ReadOnly Property DataLength As Integer
        Get
            Return Me._DataLength
        End Get
    End Property
    Public ReadOnly Property MaxDataLength As Long
        Get
            Return Me._MaxDataLength
        End Get
    End Property
    Public ReadOnly Property IndexLength As Integer
        Get
            Return Me._IndexLength
        End Get
    End Property
    Public ReadOnly Property DataFree As Integer
        Get
            Return Me._DataFree
        End Get
    End Property
    Public ReadOnly Property AutoIncrement As Integer
        Get
            Return Me._AutoIncrement
        End Get
    End Property
    Public ReadOnly Property CreateTime As DateTime
        Get
            Return Me._CreateTime
        End Get
    End Property
    Public ReadOnly Property UpdateTime As DateTime
        Get
            Return Me._UpdateTime
        End Get
    End Property
    Public ReadOnly Property CheckTime As DateTime
        Get
            Return Me._CheckTime
        End Get
    End Property
    Public ReadOnly Property TableCollation As String
        Get
            Return Me._TableCollation
        End Get
    End Property
    Public ReadOnly Property Checksum As Integer
        Get
            Return Me._Checksum
        End Get
    End Property
    Public ReadOnly Property CreateOptions As String
        Get
            Return Me._CreateOptions
        End Get
    End Property
    Public ReadOnly Property TableComment As String Implements IHasColumns.TableComment
        Get
            Return Me._TableComment
        End Get
    End Property
#End Region

#Region "列の処理"
    '''<summary>列の一覧を返します．</summary>
    Public ReadOnly Property Columns As TMyTableColumns
        Get
            Return Me._Columns
        End Get
    End Property
    '''<summary>指定した位置の列を返します．</summary>
    Public ReadOnly Property Columns(ByVal Index As Integer) As TMyTableColumn
        Get
            ' Index is a position in _Columns as it was last loaded by RefreshColumn.
            Return Me._Columns.Items(Index)
        End Get
    End Property
    ''' <summary>
    ''' Protected Friend limits direct access to this assembly and to subclasses. Code holding an
    ''' IHasColumns can still reach the shared MyQuery through the interface mapping.
    ''' </summary>
    Protected Friend ReadOnly Property Query As TMyQuery Implements IHasColumns.Query
        Get
            Return MyQuery
        End Get
    End Property
#End Region

#Region "トリガの列挙"
    ''<summary>トリガの列挙</summary>
    Public ReadOnly Property Triggers(ByVal Index As Integer) As TMyTrigger Implements IHasColumns.Triggers
        Get
            ' Index is zero-based into the list that RefreshTrigger built. A value outside 0 to
            ' TriggerCount-1 throws ArgumentOutOfRangeException.
            Return Me._Triggers.Item(Index)
        End Get
    End Property
    ''<summary>トリガの数を返します．</summary>
    Public ReadOnly Property TriggerCount As Integer Implements IHasColumns.TriggerCount
        Get
            Return Me._Triggers.Count
        End Get
    End Property
    Public Sub RefreshTrigger() Implements IHasColumns.RefreshTrigger
        ' Clearing first keeps repeated calls from piling up duplicates. If Execute throws, the
        ' list stays empty.
        Me._Triggers.Clear()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("SELECT")
        Me.MyQuery.SQL.AppendLine(" TRIGGER_CATALOG")
        Me.MyQuery.SQL.AppendLine(",TRIGGER_SCHEMA")
        Me.MyQuery.SQL.AppendLine(",TRIGGER_NAME")
        Me.MyQuery.SQL.AppendLine(",EVENT_MANIPULATION")
        Me.MyQuery.SQL.AppendLine(",EVENT_OBJECT_CATALOG")
        Me.MyQuery.SQL.AppendLine(",EVENT_OBJECT_SCHEMA")
        Me.MyQuery.SQL.AppendLine(",EVENT_OBJECT_TABLE")
        Me.MyQuery.SQL.AppendLine(",ACTION_ORDER")
        Me.MyQuery.SQL.AppendLine(",ACTION_CONDITION")
        Me.MyQuery.SQL.AppendLine(",ACTION_STATEMENT")
        Me.MyQuery.SQL.AppendLine(",ACTION_ORIENTATION")
        Me.MyQuery.SQL.AppendLine(",ACTION_TIMING")
        Me.MyQuery.SQL.AppendLine(",ACTION_REFERENCE_OLD_TABLE")
        Me.MyQuery.SQL.AppendLine(",ACTION_REFERENCE_NEW_TABLE")
        Me.MyQuery.SQL.AppendLine(",ACTION_REFERENCE_OLD_ROW")
        Me.MyQuery.SQL.AppendLine(",ACTION_REFERENCE_NEW_ROW")
        Me.MyQuery.SQL.AppendLine(",CREATED")
        Me.MyQuery.SQL.AppendLine(",SQL_MODE")
        Me.MyQuery.SQL.AppendLine(",DEFINER")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        Me.MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        Me.MyQuery.SQL.AppendLine(",DATABASE_COLLATION")
        Me.MyQuery.SQL.AppendLine("FROM")
        Me.MyQuery.SQL.AppendLine(" information_schema.triggers")
        Me.MyQuery.SQL.AppendLine("where")
        ' The schema and table name are bound with DeclareAndSet rather than spliced into the SQL
        ' text. Their values come from TableSchema and TableName, which are set only after
        ' RefreshDefinition has found the table.
        Me.MyQuery.SQL.AppendLine("EVENT_OBJECT_SCHEMA=?table_schema")
        Me.MyQuery.SQL.AppendLine("AND EVENT_OBJECT_TABLE=?table_name")
        Me.MyQuery.SQL.AppendLine("ORDER BY")
        ' Rows come back grouped by timing, with AFTER sorting before BEFORE as text, and then by
        ' event.
        Me.MyQuery.SQL.AppendLine(" ACTION_TIMING")
        Me.MyQuery.SQL.AppendLine(",EVENT_MANIPULATION")
        Me.MyQuery.DeclareAndSet("table_schema", Me.TableSchema)
        Me.MyQuery.DeclareAndSet("table_name", Me.TableName)
        Me.MyQuery.Execute()
        While Not Me.MyQuery.Eof
            ' Each trigger is created under this table's owner collection, with the trigger name
            ' as its object name. Every selected information_schema column is then copied into its
            ' fields.
            Dim trg As New TMyTrigger(Me._Owner, Me.MyQuery.FieldAsString("TRIGGER_NAME"))
            trg._TriggerCatalog = Me.MyQuery.FieldAsString("trigger_catalog")
            trg._TriggerSchema = Me.MyQuery.FieldAsString("trigger_schema")
            trg._TriggerName = Me.MyQuery.FieldAsString("trigger_name")
            trg._EventManipulation = Me.MyQuery.FieldAsString("event_manipulation")
            trg._EventObjectCatalog = Me.MyQuery.FieldAsString("event_object_catalog")
            trg._EventObjectSchema = Me.MyQuery.FieldAsString("event_object_schema")
            trg._EventObjectTable = Me.MyQuery.FieldAsString("event_object_table")
            trg._ActionOrder = Me.MyQuery.FieldAsInteger("action_order")
            trg._ActionCondition = Me.MyQuery.FieldAsString("action_condition")
            trg._ActionStatement = Me.MyQuery.FieldAsString("action_statement")
            trg._ActionOrientation = Me.MyQuery.FieldAsString("action_orientation")
            trg._ActionTiming = Me.MyQuery.FieldAsString("action_timing")
            trg._ActionReferenceOldTable = Me.MyQuery.FieldAsString("action_reference_old_table")
            trg._ActionReferenceNewTable = Me.MyQuery.FieldAsString("action_reference_new_table")
            trg._ActionReferenceOldRow = Me.MyQuery.FieldAsString("action_reference_old_row")
            trg._ActionReferenceNewRow = Me.MyQuery.FieldAsString("action_reference_new_row")
            trg._Created = Me.MyQuery.FieldAsDateTime("created")
            trg._SqlMode = Me.MyQuery.FieldAsString("sql_mode")
            trg._Definer = Me.MyQuery.FieldAsString("definer")
            trg._CharacterSetClient = Me.MyQuery.FieldAsString("character_set_client")
            trg._CollationConnection = Me.MyQuery.FieldAsString("collation_connection")
            trg._DatabaseCollation = Me.MyQuery.FieldAsString("database_collation")
            ' MoveNext advances the cursor, and Eof ends the loop after the last row. A table with
            ' no triggers therefore leaves the list empty.
            Me._Triggers.Add(trg)
            Me.MyQuery.MoveNext()
        End While
        Me.MyQuery.Close()
    End Sub
    ''<summary>ViewまたはTableの列数を返します．</summary>
    Public ReadOnly Property ColumnCount As Integer Implements IHasColumns.ColumnCount
        Get
            Return Me._Columns.Count
        End Get
    End Property
#End Region

#Region "データの処理"
    Public Sub RefreshColumn() Implements IHasColumns.RefreshColumn
        ' Column loading is handed entirely to the TMyTableColumns collection built in the
        ' constructor.
        Me._Columns.Refresh()
    End Sub
    ''' <summary>
    ''' A Limit of 0 (the default) or less makes RefreshData emit no limit or offset clause, so
    ''' every row is fetched.
    ''' </summary>
    Private _Limit As Integer = 0
    Private _Offset As Integer = 0
    Private _Triggers As New List(Of TMyTrigger)
    Public Property Limit As Integer Implements IHasColumns.Limit
        Get
            Return Me._Limit
        End Get
        Set(ByVal Value As Integer)
            Me._Limit = Value
        End Set
    End Property
    ''' <summary>
    ''' Offset takes effect only while Limit is above 0. It is written into the SQL as it stands,
    ''' with no range check.
    ''' </summary>
    Public Property Offset As Integer Implements IHasColumns.Offset
        Get
            Return Me._Offset
        End Get
        Set(ByVal Value As Integer)
            Me._Offset = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the first table of MyQuery's DataSet. Every method here runs its SQL through that
    ''' same MyQuery, so read this right after RefreshData and before calling another of them.
    ''' </summary>
    Public ReadOnly Property DataTable As DataTable Implements IHasColumns.DataTable
        Get
            Return Me.MyQuery.DataSet.Tables(0)
        End Get
    End Property
    Public Sub RefreshData() Implements IHasColumns.RefreshData
        Me.MyQuery.Close()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" *")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" `" & Me.DatabaseName & "`.`" & Me.ObjectName & "`")
        ' Conditions follows a fixed 1=1, so it must begin with a connective. For example,
        ' Conditions = "and id > 10" produces where, 1=1, and id > 10 on successive lines.
        If Me._Conditions.Length > 0 Then
            Me.MyQuery.SQL.AppendLine("where")
            Me.MyQuery.SQL.AppendLine("1=1")
            ' Conditions is added as SQL text and ends its line, so paging can follow it.
            Me.MyQuery.SQL.AppendLine(Me._Conditions)
        End If
        ' Example: Limit 50 with Offset 100 appends limit 50 and offset 100, which returns rows
        ' 101 to 150. With no order by, the server decides which rows those are.
        If Me._Limit > 0 Then
            Me.MyQuery.SQL.AppendLine("limit " & Me._Limit.ToString)
            Me.MyQuery.SQL.AppendLine("offset " & Me._Offset.ToString)
        End If
        ' The result is left open on MyQuery so that DataTable, CopyData and SaveData can read it
        ' afterwards.
        Me.MyQuery.Execute()
    End Sub
    Public Sub CopyData() Implements IHasColumns.CopyData
        ' Copies the tab-separated text of the last loaded result, so RefreshData should run
        ' first. The Clipboard call needs an STA thread.
        Windows.Forms.Clipboard.SetText(Me.MyQuery.DataSetText(TMyQuery.TColSeparator.csTab))
    End Sub
    Public Sub RefreshAll() Implements IHasColumns.RefreshAll
        ' RefreshDefinition runs first, so RefreshColumn and RefreshTrigger use the TableSchema and
        ' TableName it has just loaded.
        Me.RefreshDefinition()
        Me.RefreshColumn()
        Me.RefreshTrigger()
    End Sub
    Public Sub SaveData(ByVal AFileName As String) Implements IHasColumns.SaveData
        ' Passing False overwrites any existing file. Encoding.UTF8 makes the writer emit a byte
        ' order mark.
        Dim w As New System.IO.StreamWriter(AFileName, False, System.Text.Encoding.UTF8)
        Try
            w.Write(Me.MyQuery.DataSetText(TMyQuery.TColSeparator.csTab))
            w.Flush()
        Finally
            ' Runs even when DataSetText or Write throws, so the file handle is always released.
            w.Close()
            w.Dispose()
        End Try
    End Sub

#End Region

#Region "定義情報の処理"
    Public Sub RefreshDefinition() Implements IHasColumns.RefreshDefinition
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" table_catalog")
        Me.MyQuery.SQL.AppendLine(",table_schema")
        Me.MyQuery.SQL.AppendLine(",table_name")
        Me.MyQuery.SQL.AppendLine(",table_type")
        Me.MyQuery.SQL.AppendLine(",engine")
        Me.MyQuery.SQL.AppendLine(",version")
        Me.MyQuery.SQL.AppendLine(",row_format")
        Me.MyQuery.SQL.AppendLine(",table_rows")
        Me.MyQuery.SQL.AppendLine(",avg_row_length")
        Me.MyQuery.SQL.AppendLine(",data_length")
        Me.MyQuery.SQL.AppendLine(",max_data_length")
        Me.MyQuery.SQL.AppendLine(",index_length")
        Me.MyQuery.SQL.AppendLine(",data_free")
        Me.MyQuery.SQL.AppendLine(",auto_increment")
        Me.MyQuery.SQL.AppendLine(",create_time")
        Me.MyQuery.SQL.AppendLine(",update_time")
        Me.MyQuery.SQL.AppendLine(",check_time")
        Me.MyQuery.SQL.AppendLine(",table_collation")
        Me.MyQuery.SQL.AppendLine(",checksum")
        Me.MyQuery.SQL.AppendLine(",create_options")
        Me.MyQuery.SQL.AppendLine(",table_comment")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" information_schema.tables")
        Me.MyQuery.SQL.AppendLine("where")
        Me.MyQuery.SQL.AppendLine("table_schema=?table_schema")
        ' The like filter matches table types such as BASE TABLE but not VIEW, so a view with the
        ' same name is not read here.
        Me.MyQuery.SQL.AppendLine("and table_type like '%TABLE%'")
        Me.MyQuery.SQL.AppendLine("and table_name=?table_name")
        ' Unlike RefreshTrigger, these filters use DatabaseName and ObjectName from the
        ' constructor, which is what lets this method run first.
        Me.MyQuery.DeclareAndSet("table_schema", Me.DatabaseName)
        Me.MyQuery.DeclareAndSet("table_name", Me.ObjectName)
        Me.MyQuery.Execute()
        ' With no matching row nothing is assigned and the earlier values remain. The query is
        ' closed either way.
        If Not Me.MyQuery.Eof Then
            Me._TableCatalog = Me.MyQuery.FieldAsString("table_catalog")
            Me._TableSchema = Me.MyQuery.FieldAsString("table_schema")
            Me._TableName = Me.MyQuery.FieldAsString("table_name")
            Me._TableType = Me.MyQuery.FieldAsString("table_type")
            Me._Engine = Me.MyQuery.FieldAsString("engine")
            Me._Version = Me.MyQuery.FieldAsInteger("version")
            Me._RowFormat = Me.MyQuery.FieldAsString("row_format")
            Me._TableRows = Me.MyQuery.FieldAsInteger("table_rows")
            Me._AvgRowLength = Me.MyQuery.FieldAsInteger("avg_row_length")
            Me._DataLength = Me.MyQuery.FieldAsInteger("data_length")
            Me._MaxDataLength = Val(Me.MyQuery.FieldAsString("max_data_length"))
            Me._IndexLength = Me.MyQuery.FieldAsInteger("index_length")
            Me._DataFree = Me.MyQuery.FieldAsInteger("data_free")
            Me._AutoIncrement = Me.MyQuery.FieldAsInteger("auto_increment")
            Me._CreateTime = Me.MyQuery.FieldAsDateTime("create_time")
            Me._UpdateTime = Me.MyQuery.FieldAsDateTime("update_time")
            Me._CheckTime = Me.MyQuery.FieldAsDateTime("check_time")
            Me._TableCollation = Me.MyQuery.FieldAsString("table_collation")
            Me._Checksum = Me.MyQuery.FieldAsInteger("checksum")
            Me._CreateOptions = Me.MyQuery.FieldAsString("create_options")
            Me._TableComment = Me.MyQuery.FieldAsString("table_comment")
        End If
        Me.MyQuery.Close()
    End Sub
#End Region

#Region "抽出条件とカーディナリティ"
    ''' <summary>
    ''' Starts as String.Empty because RefreshData reads its Length. Assign String.Empty, not
    ''' Nothing, to remove the filter.
    ''' </summary>
    Private _Conditions As String = String.Empty
    Public Property Conditions As String Implements IHasColumns.Conditions
        Get
            Return Me._Conditions
        End Get
        Set(ByVal Value As String)
            Me._Conditions = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets how many prefix lengths GetCardinarySet measures. A value of 0 gives only the
    ''' whole-column ratio, while 3 adds ratios for the first 1, 2 and 3 characters.
    ''' </summary>
    Private _PrefixLength As Integer
    Public Property PrefixLength As Integer Implements IHasColumns.PrefixLength
        Get
            Return Me._PrefixLength
        End Get
        Set(ByVal Value As Integer)
            Me._PrefixLength = Value
        End Set
    End Property
    Public Function GetCardinarySet(ByVal AColumnName As String) As DataTable Implements IHasColumns.GetCardinarySet
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        ' c0 is the number of distinct values divided by the number of rows. For example, 250
        ' distinct values in 1000 rows gives 0.25.
        Me.MyQuery.SQL.Append(" count(distinct ").Append(AColumnName).AppendLine(") / count(*) as c0")
        For i As Integer = 1 To Me._PrefixLength
            ' Each ci repeats that ratio over the first i characters using left(). With
            ' PrefixLength 2, the query selects c0, c1 and c2.
            Me.MyQuery.SQL.Append(",count(distinct left(").Append(AColumnName).Append(",").Append(i.ToString).Append(")) / count(*) as c").AppendLine(i.ToString)
        Next
        Me.MyQuery.SQL.AppendLine("from")
        ' DatabaseName and ObjectName come from the constructor, so this works before
        ' RefreshDefinition has run.
        Me.MyQuery.SQL.Append(" `").Append(Me.DatabaseName).Append("`.`").Append(Me.ObjectName).AppendLine("`")
        Me.MyQuery.Execute()
        Try
            ' The aggregate query returns a single row, which is read through Rows(0) below.
            Dim dst As DataTable = Me.MyQuery.DataSet.Tables(0)
            Dim x As New DataTable
            x.Columns.Add("count", GetType(String))
            x.Columns.Add("value", GetType(Decimal))
            ' Each result column becomes one row of x, in the select order c0, c1 and upward. The
            ' alias goes into count and the ratio into value.
            For i As Integer = 0 To dst.Columns.Count - 1
                Dim r As DataRow = x.NewRow
                ' Looking up the column named "c" & i and reading ColumnName back yields that same
                ' alias. This only works while the result columns keep that naming order.
                r("count") = dst.Columns("c" & i.ToString).ColumnName
                ' Reads the value by position, which matches ci because the query selects the
                ' columns in that order.
                r("value") = dst.Rows(0).Item(i)
                x.Rows.Add(r)
            Next
            Return x
        Finally
            ' The ratios were copied into the new table x, so the returned table stays usable
            ' after MyQuery closes.
            Me.MyQuery.Close()
        End Try
    End Function
#End Region

End Class
