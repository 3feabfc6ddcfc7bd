''' <summary>
''' Wraps one system view so a caller can load its definition row from information_schema.tables,
''' its columns and triggers, and its rows with optional filtering and paging. Most methods go
''' through the single inherited MyQuery, so each call replaces the previous SQL and result.
''' RefreshData leaves its result open for DataTable, CopyData and SaveData to read, while the
''' definition, trigger, count and cardinality queries close theirs when done. Definition and
''' trigger data are stored in fields, so they keep their old values until the matching Refresh
''' method runs again.
''' </summary>
Public Class TMySystemView
    Inherits TCustomMyObject
    Implements IHasColumns

    ''' <summary>
    ''' 行数を求める
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>大容量の場合、非常に時間がかかる。できれば使わない方がよい。</remarks>
    Public Function GetRowCount() As Integer Implements IHasColumns.GetRowCount
        ' Close comes first so that any result left open by RefreshData is released before Clear
        ' and the new statement.
        MyQuery.Close()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("select")
        MyQuery.SQL.AppendLine(" count(*) as cnt")
        MyQuery.SQL.AppendLine("from")
        MyQuery.SQL.Append(" `").Append(DatabaseName).Append("`.`").Append(ObjectName).AppendLine("`")
        MyQuery.Execute()

        ' The return value is read before Finally runs, and Close still happens if reading the
        ' field throws, so the count query is never left open.
        Try
            Return MyQuery.FieldAsInteger("cnt")
        Finally
            MyQuery.Close()
        End Try
    End Function


    ''' <summary>
    ''' The owner collection is kept so RefreshTrigger can create each TMyTrigger with the same
    ''' owner as this view.
    ''' </summary>
    Friend _Owner As TCustomMyObjects
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)

        _Owner = AOwner

        ' The column list is created with this view as its parent; its contents come from
        ' RefreshColumn.
        _Columns = New TMyTableColumns(Me)

    End Sub

    ''' <summary>
    ''' Runs SHOW CREATE TABLE on every read, and the Finally closes the query on both the success
    ''' path and the throw path.
    ''' </summary>
    Public Overrides ReadOnly Property Source() As String Implements IHasColumns.Source
        Get
            Dim msSQL As String

            With MyQuery
                .Clear()
                .SQL.AppendLine("show create table `" & DatabaseName & "`.`" & ObjectName & "`")
                .Execute()

                Try
                    If .Eof = False Then
                        msSQL = .FieldAsString("create table")
                    Else
                        ' msSQL is assigned only when a row is found, so throwing here is what
                        ' keeps a missing object from ever reaching the Return.
                        Throw New Exception()
                    End If
                Finally
                    .Close()
                End Try
            End With

            Return msSQL
        End Get
    End Property

    ''' <summary>
    ''' Each Friend field below holds one column of information_schema.tables and is set by
    ''' RefreshDefinition. The properties only return them, so they show the values from the last
    ''' successful refresh.
    ''' </summary>
    Friend _TableCatalog As String
    Public ReadOnly Property TableCatalog() As String
        Get
            Return _TableCatalog
        End Get
    End Property
    ''' <summary>
    ''' TableSchema and TableName are filled by RefreshDefinition and are the values RefreshTrigger
    ''' binds as its filter.
    ''' </summary>
    Friend _TableSchema As String
    Public ReadOnly Property TableSchema() As String Implements IHasColumns.TableSchema
        Get
            Return _TableSchema
        End Get
    End Property
    Friend _TableName As String
    Public ReadOnly Property TableName() As String Implements IHasColumns.TableName
        Get
            Return _TableName
        End Get
    End Property
    Friend _TableType As String
    Public ReadOnly Property TableType() As String
        Get
            Return _TableType
        End Get
    End Property
    Friend _Engine As String
    Public ReadOnly Property Engine() As String
        Get
            Return _Engine
        End Get
    End Property
    Friend _Version As Integer
    Public ReadOnly Property Version() As Integer
        Get
            Return _Version
        End Get
    End Property
    Friend _RowFormat As String
    Public ReadOnly Property RowFormat() As String
        Get
            Return _RowFormat
        End Get
    End Property
    Friend _TableRows As Integer
    Public ReadOnly Property TableRows() As Integer
        Get
            Return _TableRows
        End Get
    End Property
    Friend _AvgRowLength As Integer
    Public ReadOnly Property AvgRowLength() As Integer
        Get
            Return _AvgRowLength
        End Get
    End Property
    Friend _DataLength As Integer
    Public ReadOnly Property DataLength() As Integer
        Get
            Return _DataLength
        End Get
    End Property
    ''' <summary>
    ''' A Long, unlike the other sizes, because RefreshDefinition parses it with Val from text
    ''' instead of reading it as an Integer.
    ''' </summary>
    Friend _MaxDataLength As Long
    Public ReadOnly Property MaxDataLength() As Long
        Get
            Return _MaxDataLength
        End Get
    End Property
    Friend _IndexLength As Integer
    Public ReadOnly Property IndexLength() As Integer
        Get
            Return _IndexLength
        End Get
    End Property
    Friend _DataFree As Integer
    Public ReadOnly Property DataFree() As Integer
        Get
            Return _DataFree
        End Get
    End Property
    Friend _AutoIncrement As Integer
    Public ReadOnly Property AutoIncrement() As Integer
        Get
            Return _AutoIncrement
        End Get
    End Property
    Friend _CreateTime As Date
    Public ReadOnly Property CreateTime() As Date
        Get
            Return _CreateTime
        End Get
    End Property
    Friend _UpdateTime As Date
    Public ReadOnly Property UpdateTime() As Date
        Get
            Return _UpdateTime
        End Get
    End Property
    Friend _CheckTime As Date
    Public ReadOnly Property CheckTime() As Date
        Get
            Return _CheckTime
        End Get
    End Property
    Friend _TableCollation As String
    Public ReadOnly Property TableCollation() As String
        Get
            Return _TableCollation
        End Get
    End Property
    Friend _Checksum As Integer
    Public ReadOnly Property Checksum() As Integer
        Get
            Return _Checksum
        End Get
    End Property
    Friend _CreateOptions As String
    Public ReadOnly Property CreateOptions() As String
        Get
            Return _CreateOptions
        End Get
    End Property
    Friend _TableComment As String
    Public ReadOnly Property TableComment() As String Implements IHasColumns.TableComment
        Get
            Return _TableComment
        End Get
    End Property

    Private _Columns As TMyTableColumns
    Public ReadOnly Property Columns() As TMyTableColumns
        Get
            Return _Columns
        End Get
    End Property
    Public ReadOnly Property Columns(ByVal Index As Integer) As TMyTableColumn
        Get
            Return _Columns(Index)
        End Get
    End Property

    Public ReadOnly Property Query() As TMyQuery Implements IHasColumns.Query
        Get
            Return MyQuery
        End Get
    End Property

    ''' <summary>
    ''' Indexes into the list built by the last RefreshTrigger, in the order of its ORDER BY clause.
    ''' </summary>
    Public ReadOnly Property Triggers(ByVal Index As Integer) As TMyTrigger Implements IHasColumns.Triggers
        Get
            Return _Triggers(Index)
        End Get
    End Property
    Public ReadOnly Property TriggerCount() As Integer Implements IHasColumns.TriggerCount
        Get
            Return _Triggers.Count
        End Get
    End Property
    ''' <summary>
    ''' Held privately and replaced as a whole by each RefreshTrigger.
    ''' </summary>
    Private _Triggers As New List(Of TMyTrigger)
    ''' <summary>
    ''' The list is cleared before the query runs, so if the query throws, the list is left empty
    ''' rather than holding the previous triggers.
    ''' </summary>
    Public Sub RefreshTrigger() Implements IHasColumns.RefreshTrigger
        _Triggers.Clear()

        With MyQuery
            .Clear()
            .SQL.AppendLine("SELECT")
            .SQL.AppendLine(" TRIGGER_CATALOG")
            .SQL.AppendLine(",TRIGGER_SCHEMA")
            .SQL.AppendLine(",TRIGGER_NAME")
            .SQL.AppendLine(",EVENT_MANIPULATION")
            .SQL.AppendLine(",EVENT_OBJECT_CATALOG")
            .SQL.AppendLine(",EVENT_OBJECT_SCHEMA")
            .SQL.AppendLine(",EVENT_OBJECT_TABLE")
            .SQL.AppendLine(",ACTION_ORDER")
            .SQL.AppendLine(",ACTION_CONDITION")
            .SQL.AppendLine(",ACTION_STATEMENT")
            .SQL.AppendLine(",ACTION_ORIENTATION")
            .SQL.AppendLine(",ACTION_TIMING")
            .SQL.AppendLine(",ACTION_REFERENCE_OLD_TABLE")
            .SQL.AppendLine(",ACTION_REFERENCE_NEW_TABLE")
            .SQL.AppendLine(",ACTION_REFERENCE_OLD_ROW")
            .SQL.AppendLine(",ACTION_REFERENCE_NEW_ROW")
            .SQL.AppendLine(",CREATED")
            .SQL.AppendLine(",SQL_MODE")
            .SQL.AppendLine(",DEFINER")
            .SQL.AppendLine(",CHARACTER_SET_CLIENT")
            .SQL.AppendLine(",COLLATION_CONNECTION")
            .SQL.AppendLine(",DATABASE_COLLATION")
            .SQL.AppendLine("FROM")
            .SQL.AppendLine(" information_schema.triggers")
            .SQL.AppendLine("where")
            ' The filter is bound from TableSchema and TableName rather than DatabaseName and
            ' ObjectName, and those two stay unset until RefreshDefinition finds the view.
            .SQL.AppendLine("EVENT_OBJECT_SCHEMA=?table_schema")
            .SQL.AppendLine("AND EVENT_OBJECT_TABLE=?table_name")
            ' Sorting is on the text values, so AFTER comes before BEFORE, and within one timing
            ' the events run DELETE, INSERT, UPDATE.
            .SQL.AppendLine("ORDER BY")
            .SQL.AppendLine(" ACTION_TIMING")
            .SQL.AppendLine(",EVENT_MANIPULATION")

            .DeclareAndSet("table_schema", TableSchema)
            .DeclareAndSet("table_name", TableName)

            .Execute()

            ' Walks the rows with Eof and MoveNext, creating one TMyTrigger per row. The
            ' constructor name and _TriggerName come from the same column.
            Do While .Eof = False
                Dim mt As New TMyTrigger(_Owner, .FieldAsString("TRIGGER_NAME"))

                mt._TriggerCatalog = .FieldAsString("trigger_catalog")
                mt._TriggerSchema = .FieldAsString("trigger_schema")
                mt._TriggerName = .FieldAsString("trigger_name")
                mt._EventManipulation = .FieldAsString("event_manipulation")
                mt._EventObjectCatalog = .FieldAsString("event_object_catalog")
                mt._EventObjectSchema = .FieldAsString("event_object_schema")
                mt._EventObjectTable = .FieldAsString("event_object_table")
                mt._ActionOrder = .FieldAsInteger("action_order")
                mt._ActionCondition = .FieldAsString("action_condition")
                mt._ActionStatement = .FieldAsString("action_statement")
                mt._ActionOrientation = .FieldAsString("action_orientation")
                mt._ActionTiming = .FieldAsString("action_timing")
                mt._ActionReferenceOldTable = .FieldAsString("action_reference_old_table")
                mt._ActionReferenceNewTable = .FieldAsString("action_reference_new_table")
                mt._ActionReferenceOldRow = .FieldAsString("action_reference_old_row")
                mt._ActionReferenceNewRow = .FieldAsString("action_reference_new_row")
                mt._Created = .FieldAsDateTime("created")
                mt._SqlMode = .FieldAsString("sql_mode")
                mt._Definer = .FieldAsString("definer")
                mt._CharacterSetClient = .FieldAsString("character_set_client")
                mt._CollationConnection = .FieldAsString("collation_connection")
                mt._DatabaseCollation = .FieldAsString("database_collation")

                _Triggers.Add(mt)
                .MoveNext()
            Loop
            .Close()
        End With
    End Sub

    Public ReadOnly Property ColumnCount() As Integer Implements IHasColumns.ColumnCount
        Get
            Return _Columns.Count
        End Get
    End Property
    Public Sub RefreshColumn() Implements IHasColumns.RefreshColumn
        _Columns.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the first table of whatever MyQuery loaded last, so it shows RefreshData's rows only
    ''' if no other query has run since.
    ''' </summary>
    Public ReadOnly Property DataTable() As DataTable Implements IHasColumns.DataTable
        Get
            Return MyQuery.DataSet.Tables(0)
        End Get
    End Property

    ''' <summary>
    ''' Close first releases any earlier result. This query is deliberately not closed afterwards,
    ''' so its rows stay available to DataTable, CopyData and SaveData.
    ''' </summary>
    Public Sub RefreshData() Implements IHasColumns.RefreshData
        With MyQuery
            .Close()

            .Clear()
            .SQL.AppendLine("select")
            .SQL.AppendLine(" *")
            .SQL.AppendLine("from")
            ' Named by DatabaseName and ObjectName, so this works before RefreshDefinition.
            .SQL.AppendLine(" `" & DatabaseName & "`.`" & ObjectName & "`")

            ' 1=1 lets Conditions start with a connector. Example: Conditions "and id > 10"
            ' gives where 1=1 and id > 10. Conditions ends its line, so limit stays apart.
            If _Conditions.Length > 0 Then
                .SQL.AppendLine("where")
                .SQL.AppendLine("1=1")
                .SQL.AppendLine(_Conditions)
            End If

            ' Paging applies only when Limit is positive. Example: Limit 50 and Offset 100 append
            ' limit 50 and offset 100, which returns rows 101 to 150. Offset on its own has no
            ' effect while Limit is 0.
            If _Limit > 0 Then
                .SQL.AppendLine("limit " & _Limit.ToString())
                .SQL.AppendLine("offset " & _Offset.ToString())
            End If

            .Execute()
        End With
    End Sub

    ''' <summary>
    ''' Zero means no limit or offset clause is written.
    ''' </summary>
    Private _Limit As Integer = 0
    Public Property Limit() As Integer Implements IHasColumns.Limit
        Get
            Return _Limit
        End Get
        Set(ByVal Value As Integer)
            _Limit = Value
        End Set
    End Property

    Private _Offset As Integer = 0
    Public Property Offset() As Integer Implements IHasColumns.Offset
        Get
            Return _Offset
        End Get
        Set(ByVal Value As Integer)
            _Offset = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the tab-separated text of MyQuery's current result, so it reflects whichever query
    ''' ran last.
    ''' </summary>
    Public Sub CopyData() Implements IHasColumns.CopyData
        Clipboard.SetText(MyQuery(TMyQuery.TColSeparator.csTab))
    End Sub
    ''' <summary>
    ''' Runs three queries on MyQuery, so any rows from RefreshData are replaced.
    ''' RefreshDefinition runs first, so the other two use the names it loads.
    ''' </summary>
    Public Sub RefreshAll() Implements IHasColumns.RefreshAll
        RefreshDefinition()
        RefreshColumn()
        RefreshTrigger()
    End Sub
    ''' <summary>
    ''' Overwrites the file (append is False) with the same tab-separated text CopyData uses,
    ''' written as UTF-8. The Finally closes the writer even if the write fails.
    ''' </summary>
    Public Sub SaveData(ByVal AFileName As String) Implements IHasColumns.SaveData
        With New System.IO.StreamWriter(AFileName, False, System.Text.Encoding.UTF8)
            Try
                .Write(MyQuery(TMyQuery.TColSeparator.csTab))
                .Flush()
            Finally
                .Close()
                .Dispose()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Loads this view's row from information_schema.tables. Because of the table_type filter, an
    ''' ordinary table or view with the same name finds no row, and then every field keeps its
    ''' earlier value.
    ''' </summary>
    Public Sub RefreshDefinition() Implements IHasColumns.RefreshDefinition
        With MyQuery
            .Clear()
            .SQL.AppendLine("select")
            .SQL.AppendLine(" table_catalog")
            .SQL.AppendLine(",table_schema")
            .SQL.AppendLine(",table_name")
            .SQL.AppendLine(",table_type")
            .SQL.AppendLine(",engine")
            .SQL.AppendLine(",version")
            .SQL.AppendLine(",row_format")
            .SQL.AppendLine(",table_rows")
            .SQL.AppendLine(",avg_row_length")
            .SQL.AppendLine(",data_length")
            .SQL.AppendLine(",max_data_length")
            .SQL.AppendLine(",index_length")
            .SQL.AppendLine(",data_free")
            .SQL.AppendLine(",auto_increment")
            .SQL.AppendLine(",create_time")
            .SQL.AppendLine(",update_time")
            .SQL.AppendLine(",check_time")
            .SQL.AppendLine(",table_collation")
            .SQL.AppendLine(",checksum")
            .SQL.AppendLine(",create_options")
            .SQL.AppendLine(",table_comment")
            .SQL.AppendLine("from")
            .SQL.AppendLine(" information_schema.tables")
            .SQL.AppendLine("where")
            .SQL.AppendLine("table_schema=?table_schema")
            .SQL.AppendLine("and table_name=?table_name")
            .SQL.AppendLine("and table_type like '%SYSTEM VIEW%'")

            ' Bound from the names the object was created with, because the Table* fields are what
            ' this query fills.
            .DeclareAndSet("table_schema", DatabaseName)
            .DeclareAndSet("table_name", ObjectName)

            .Execute()
            If .Eof = False Then
                _TableCatalog = .FieldAsString("table_catalog")
                _TableSchema = .FieldAsString("table_schema")
                _TableName = .FieldAsString("table_name")
                _TableType = .FieldAsString("table_type")
                _Engine = .FieldAsString("engine")
                _Version = .FieldAsInteger("version")
                _RowFormat = .FieldAsString("row_format")
                _TableRows = .FieldAsInteger("table_rows")
                _AvgRowLength = .FieldAsInteger("avg_row_length")
                _DataLength = .FieldAsInteger("data_length")
                ' max_data_length is read as text and converted with Val, whose Double result is
                ' stored as a Long; non-numeric text gives 0.
                _MaxDataLength = Val(.FieldAsString("max_data_length"))
                _IndexLength = .FieldAsInteger("index_length")
                _DataFree = .FieldAsInteger("data_free")
                _AutoIncrement = .FieldAsInteger("auto_increment")
                _CreateTime = .FieldAsDateTime("create_time")
                _UpdateTime = .FieldAsDateTime("update_time")
                _CheckTime = .FieldAsDateTime("check_time")
                _TableCollation = .FieldAsString("table_collation")
                _Checksum = .FieldAsInteger("checksum")
                _CreateOptions = .FieldAsString("create_options")
                _TableComment = .FieldAsString("table_comment")

            End If
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Raw SQL appended after where 1=1. When it is empty, no where clause is written at all.
    ''' </summary>
    Private _Conditions As String = String.Empty
    Public Property Conditions() As String Implements IHasColumns.Conditions
        Get
            Return _Conditions
        End Get
        Set(ByVal Value As String)
            _Conditions = Value
        End Set
    End Property

    ''' <summary>
    ''' The longest prefix GetCardinarySet measures; at 0 only whole values are measured.
    ''' </summary>
    Private _PrefixLength As Integer
    Public Property PrefixLength() As Integer Implements IHasColumns.PrefixLength
        Get
            Return _PrefixLength
        End Get
        Set(ByVal Value As Integer)
            _PrefixLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Measures how selective a column and its leading prefixes are, as a distinct count divided by
    ''' the row count. Example: PrefixLength 2 gives c0 for whole values and c1 and c2 for the first
    ''' one and two characters; 40 distinct values in 100 rows gives 0.4.
    ''' </summary>
    Public Function GetCardinarySet(ByVal AColumnName As String) As DataTable Implements IHasColumns.GetCardinarySet
        With MyQuery
            '[W]
            .Clear()
            '[W]
            .SQL.AppendLine("select")
            ' AColumnName is written into the SQL exactly as given, without quoting, so it must
            ' already be valid column syntax.
            .SQL.Append(" count(distinct ").Append(AColumnName).AppendLine(") / count(*) as c0")
            For intC As Integer = 1 To _PrefixLength
                .SQL.Append(",count(distinct left(").Append(AColumnName).Append(",").Append(intC.ToString()).Append(")) / count(*) as c").AppendLine(intC.ToString())
            Next
            .SQL.AppendLine("from")
            ' Named by DatabaseName and ObjectName, so this works before RefreshDefinition.
            .SQL.Append(" `").Append(DatabaseName).Append("`.`").Append(ObjectName).AppendLine("`")
            '[R]
            .Execute()

            Try
                Dim dt As DataTable = .DataSet.Tables(0)

                '結果セットの作成
                Dim dtResult As New DataTable()
                dtResult.Columns.Add("count", GetType(String))
                dtResult.Columns.Add("value", GetType(Decimal))

                ' One output row per result column, in the order c0, c1 and onward. The value cell
                ' takes the ratio from the single result row.
                For intC As Integer = 0 To dt.Columns.Count - 1
                    Dim dr As DataRow = dtResult.NewRow()
                    ' The column is looked up by the name c plus the index and its ColumnName is
                    ' taken, so the label is that same name, for example c2.
                    dr("count") = dt.Columns("c" & intC.ToString()).ColumnName
                    dr("value") = dt.Rows(0)(intC)
                    dtResult.Rows.Add(dr)
                Next

                '終わり
                Return dtResult

            Finally
                ' Close runs after the values have been copied into dtResult, so the returned
                ' table is built from copies of the result's values.
                .Close()
            End Try
        End With
    End Function

End Class
