''<summary>Viewです．</summary>
Public Class TMyView
    Inherits TCustomMyObject
    Implements IHasColumns

#Region "行数"
    ''<summary>テーブルの行数を返します．</summary>
    Public Function GetRowCount() As Integer Implements IHasColumns.GetRowCount
        ' Closes any result left on the shared MyQuery, such as one from RefreshData, before the
        ' new SQL is built.
        MyQuery.Close()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("select")
        MyQuery.SQL.AppendLine(" count(*) as cnt")
        MyQuery.SQL.AppendLine("from")
        ' Counts all rows the view yields. Conditions, Limit and Offset are not applied.
        MyQuery.SQL.Append(" `").Append(DatabaseName).Append("`.`").Append(ObjectName).AppendLine("`")
        MyQuery.Execute()
        Try
            ' A count(*) query returns one row, so no Eof check is made. The Finally block closes
            ' MyQuery even if the read throws.
            Return MyQuery.FieldAsInteger("cnt")
        Finally
            MyQuery.Close()
        End Try
    End Function
#End Region

#Region "TCustomMyObjectの主要プロパティ"
    ''' <summary>
    ''' The collection holding this view. RefreshTrigger passes it as the owner of each TMyTrigger
    ''' it creates.
    ''' </summary>
    Friend _Owner As TCustomMyObjects
    ''' <summary>
    ''' The view uses the same TMyTableColumns collection type as a table. It is built around this
    ''' view and reloaded in place by RefreshColumn.
    ''' </summary>
    Friend _Columns As TMyTableColumns
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)
        Me._Owner = AOwner
        Me._Columns = New TMyTableColumns(Me)
    End Sub
    ''<summary>ビューの定義を返します．</summary>
    Public Overrides ReadOnly Property Source As String Implements IHasColumns.Source
        Get
            ' Unlike a table, no query runs here. The text is whatever RefreshDefinition last
            ' stored from information_schema.views, and Nothing before that.
            Return Me._ViewDefinition
        End Get
    End Property
#End Region

#Region "定義情報 information_schema.views"
    ''' <summary>
    ''' These fields hold one row of information_schema.views and are written only by
    ''' RefreshDefinition. A call that finds no row leaves them as they were.
    ''' </summary>
    Friend _TableCatalog As String
    Friend _TableSchema As String
    Friend _TableName As String
    Friend _ViewDefinition As String
    Friend _CheckOption As String
    Friend _IsUpdatable As String
    Friend _Definer As String
    Friend _SecurityType As String
    Friend _CharacterSetClient As String
    Friend _CollationConnection As String
    Public ReadOnly Property TableCatalog As String
        Get
            Return Me._TableCatalog
        End Get
    End Property
    ''' <summary>
    ''' RefreshTrigger filters on TableSchema and TableName, so RefreshDefinition must load them
    ''' before it runs.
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
    Public ReadOnly Property ViewDefinition As String
        Get
            Return Me._ViewDefinition
        End Get
    End Property
    Public ReadOnly Property CheckOption As String
        Get
            Return Me._CheckOption
        End Get
    End Property
    ''' <summary>
    ''' CheckOption and IsUpdatable keep the text that information_schema returns, such as YES or
    ''' NO, without conversion.
    ''' </summary>
    Public ReadOnly Property IsUpdatable As String
        Get
            Return Me._IsUpdatable
        End Get
    End Property
    Public ReadOnly Property Definer As String
        Get
            Return Me._Definer
        End Get
    End Property
    Public ReadOnly Property SecurityType As String
        Get
            Return Me._SecurityType
        End Get
    End Property
    Public ReadOnly Property CharacterSetClient As String
        Get
            Return Me._CharacterSetClient
        End Get
    End Property
    Public ReadOnly Property CollationConnection As String
        Get
            Return Me._CollationConnection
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
            Return Me._Columns.Items(Index)
        End Get
    End Property
    ''' <summary>
    ''' Public here, whereas TMyTable declares the same member Protected Friend. Either way it
    ''' returns the MyQuery that every method of this class shares.
    ''' </summary>
    Public ReadOnly Property Query As TMyQuery Implements IHasColumns.Query
        Get
            Return MyQuery
        End Get
    End Property
#End Region

#Region "トリガの列挙"
    ''<summary>トリガの列挙</summary>
    Public ReadOnly Property Triggers(ByVal Index As Integer) As TMyTrigger Implements IHasColumns.Triggers
        Get
            ' Zero-based index into the list that RefreshTrigger fills. A value outside 0 to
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
        ' Clearing first keeps repeated calls from adding duplicates. MySQL does not allow
        ' triggers on views, so the query normally finds none and the list stays empty.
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
        ' Bound from TableSchema and TableName, which stay Nothing until RefreshDefinition has
        ' found the view.
        Me.MyQuery.SQL.AppendLine("EVENT_OBJECT_SCHEMA=?table_schema")
        Me.MyQuery.SQL.AppendLine("AND EVENT_OBJECT_TABLE=?table_name")
        Me.MyQuery.SQL.AppendLine("ORDER BY")
        Me.MyQuery.SQL.AppendLine(" ACTION_TIMING")
        Me.MyQuery.SQL.AppendLine(",EVENT_MANIPULATION")
        Me.MyQuery.DeclareAndSet("table_schema", Me.TableSchema)
        Me.MyQuery.DeclareAndSet("table_name", Me.TableName)
        Me.MyQuery.Execute()
        While Not Me.MyQuery.Eof
            ' Each row becomes a TMyTrigger under the owner collection, named by TRIGGER_NAME,
            ' with every selected column copied into it.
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
            Me._Triggers.Add(trg)
            ' The loop stops at Eof after the last row, so zero rows leave the list empty.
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
        ' Loading is handed to the TMyTableColumns collection created in the constructor.
        Me._Columns.Refresh()
    End Sub
    Public ReadOnly Property TableComment As String Implements IHasColumns.TableComment
        Get
            ' Nothing is loaded for a view's comment, so the interface receives String.Empty
            ' rather than Nothing.
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property DataTable As System.Data.DataTable Implements IHasColumns.DataTable
        Get
            ' Returns the first table of MyQuery's DataSet. Later calls such as GetRowCount or
            ' RefreshDefinition run their SQL on the same MyQuery, so read this straight after
            ' RefreshData.
            Return Me.MyQuery.DataSet.Tables(0)
        End Get
    End Property
    ''' <summary>
    ''' A Limit of 0 (the default) or any negative value makes RefreshData fetch all rows, and
    ''' Offset is then ignored.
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
    Public Property Offset As Integer Implements IHasColumns.Offset
        Get
            Return Me._Offset
        End Get
        Set(ByVal Value As Integer)
            Me._Offset = Value
        End Set
    End Property
    Public Sub RefreshData() Implements IHasColumns.RefreshData
        Me.MyQuery.Close()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" *")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" `" & Me.DatabaseName & "`.`" & Me.ObjectName & "`")
        ' Conditions is placed after a fixed 1=1, so it should start with and or or. For example,
        ' "and status = 1" yields where, 1=1, and status = 1 on successive lines.
        If Me._Conditions.Length > 0 Then
            Me.MyQuery.SQL.AppendLine("where")
            Me.MyQuery.SQL.AppendLine("1=1")
            ' A line break follows Conditions, so a limit clause can come next.
            Me.MyQuery.SQL.AppendLine(Me._Conditions)
        End If
        ' Limit 20 with Offset 40 appends limit 20 and offset 40, the third page of 20 rows. With
        ' no order by, the server decides which rows those are.
        If Me._Limit > 0 Then
            Me.MyQuery.SQL.AppendLine("limit " & Me._Limit.ToString)
            Me.MyQuery.SQL.AppendLine("offset " & Me._Offset.ToString)
        End If
        ' The result is left open for DataTable, CopyData and SaveData to read.
        Me.MyQuery.Execute()
    End Sub
    Public Sub CopyData() Implements IHasColumns.CopyData
        ' Puts the tab-separated text of the last result on the clipboard, so RefreshData should
        ' run first.
        Windows.Forms.Clipboard.SetText(Me.MyQuery.DataSetText(TMyQuery.TColSeparator.csTab))
    End Sub
    Public Sub RefreshAll() Implements IHasColumns.RefreshAll
        ' RefreshDefinition runs first, so RefreshColumn and RefreshTrigger use the names it loads.
        Me.RefreshDefinition()
        Me.RefreshColumn()
        Me.RefreshTrigger()
    End Sub
    Public Sub SaveData(ByVal AFileName As String) Implements IHasColumns.SaveData
        ' Passing False overwrites any existing file. Encoding.UTF8 writes a byte order mark
        ' first.
        Dim w As New System.IO.StreamWriter(AFileName, False, System.Text.Encoding.UTF8)
        Try
            w.Write(Me.MyQuery.DataSetText(TMyQuery.TColSeparator.csTab))
            w.Flush()
        Finally
            ' Closes the writer whether or not the write succeeded.
            w.Close()
            w.Dispose()
        End Try
    End Sub
#End Region

#Region "定義情報の処理"
    Public Sub RefreshDefinition() Implements IHasColumns.RefreshDefinition
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("SELECT")
        Me.MyQuery.SQL.AppendLine(" TABLE_CATALOG")
        Me.MyQuery.SQL.AppendLine(",TABLE_SCHEMA")
        Me.MyQuery.SQL.AppendLine(",TABLE_NAME")
        Me.MyQuery.SQL.AppendLine(",VIEW_DEFINITION")
        Me.MyQuery.SQL.AppendLine(",CHECK_OPTION")
        Me.MyQuery.SQL.AppendLine(",IS_UPDATABLE")
        Me.MyQuery.SQL.AppendLine(",DEFINER")
        Me.MyQuery.SQL.AppendLine(",SECURITY_TYPE")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        Me.MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        Me.MyQuery.SQL.AppendLine("FROM")
        Me.MyQuery.SQL.AppendLine(" information_schema.views")
        Me.MyQuery.SQL.AppendLine("where")
        ' The filters use DatabaseName and ObjectName from the constructor, so this method needs
        ' no earlier refresh. That is why RefreshAll can call it first.
        Me.MyQuery.SQL.AppendLine("table_schema=?table_schema")
        Me.MyQuery.SQL.AppendLine("and table_name=?table_name")
        Me.MyQuery.SQL.AppendLine("order by")
        Me.MyQuery.SQL.AppendLine(" table_name")
        Me.MyQuery.DeclareAndSet("table_schema", Me.DatabaseName)
        Me.MyQuery.DeclareAndSet("table_name", Me.ObjectName)
        Me.MyQuery.Execute()
        ' With no matching view nothing is assigned and the earlier values remain. The query is
        ' closed either way.
        If Not Me.MyQuery.Eof Then
            Me._TableCatalog = Me.MyQuery.FieldAsString("table_catalog")
            Me._TableSchema = Me.MyQuery.FieldAsString("table_schema")
            Me._TableName = Me.MyQuery.FieldAsString("table_name")
            Me._ViewDefinition = Me.MyQuery.FieldAsString("view_definition")
            Me._CheckOption = Me.MyQuery.FieldAsString("check_option")
            Me._IsUpdatable = Me.MyQuery.FieldAsString("is_updatable")
            Me._Definer = Me.MyQuery.FieldAsString("definer")
            Me._SecurityType = Me.MyQuery.FieldAsString("security_type")
            Me._CharacterSetClient = Me.MyQuery.FieldAsString("character_set_client")
            Me._CollationConnection = Me.MyQuery.FieldAsString("collation_connection")
        End If
        Me.MyQuery.Close()
    End Sub
#End Region

#Region "抽出条件とカーディナリティ"
    ''' <summary>
    ''' Defaults to String.Empty because RefreshData reads its Length. Clear it with String.Empty,
    ''' not Nothing.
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
    ''' Sets how many prefix lengths GetCardinarySet checks. A value of 0 gives only c0, while 2
    ''' gives c0, c1 and c2.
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
        ' c0 divides the number of distinct values by the total number of rows. For example, 40
        ' distinct values among 200 rows gives 0.2.
        Me.MyQuery.SQL.Append(" count(distinct ").Append(AColumnName).AppendLine(") / count(*) as c0")
        For i As Integer = 1 To Me._PrefixLength
            ' Each ci repeats the ratio over left(column, i), meaning the first i characters.
            Me.MyQuery.SQL.Append(",count(distinct left(").Append(AColumnName).Append(",").Append(i.ToString).Append(")) / count(*) as c").AppendLine(i.ToString)
        Next
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.Append(" `").Append(Me.DatabaseName).Append("`.`").Append(Me.ObjectName).AppendLine("`")
        Me.MyQuery.Execute()
        Try
            ' The aggregate returns one row. Each of its columns becomes a row of x holding the
            ' column's alias and ratio.
            Dim dst As DataTable = Me.MyQuery.DataSet.Tables(0)
            Dim x As New DataTable
            x.Columns.Add("count", GetType(String))
            x.Columns.Add("value", GetType(Decimal))
            For i As Integer = 0 To dst.Columns.Count - 1
                Dim r As DataRow = x.NewRow
                ' Looking up "c" & i and reading ColumnName returns the same alias. Item(i) below
                ' reads by position, which agrees because the select lists c0 upward in order.
                r("count") = dst.Columns("c" & i.ToString).ColumnName
                r("value") = dst.Rows(0).Item(i)
                x.Rows.Add(r)
            Next
            Return x
        Finally
            ' x holds copied values, so it stays usable after MyQuery closes.
            Me.MyQuery.Close()
        End Try
    End Function
#End Region

End Class
