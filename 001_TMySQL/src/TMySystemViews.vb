''' <summary>
''' Collects the system views of one database. Refresh overrides the inherited collection method: it
''' clears the inherited list, binds the owner's DatabaseName to the shared MyQuery, and reads
''' matching rows of information_schema.tables in name order. It copies every column into a new
''' TMySystemView, and the result stays in memory until the next Refresh.
''' </summary>
Public Class TMySystemViews
    Inherits TCustomMyObjects

    ''' <summary>
    ''' Passes the owning database to the base class, whose inherited list, query and DatabaseName
    ''' are what Refresh uses.
    ''' </summary>
    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub

    Public Overrides Sub Refresh()
        _List.Clear()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("SELECT")
        MyQuery.SQL.AppendLine(" TABLE_CATALOG")
        MyQuery.SQL.AppendLine(",TABLE_SCHEMA")
        MyQuery.SQL.AppendLine(",TABLE_NAME")
        MyQuery.SQL.AppendLine(",TABLE_TYPE")
        MyQuery.SQL.AppendLine(",ENGINE")
        MyQuery.SQL.AppendLine(",VERSION")
        MyQuery.SQL.AppendLine(",ROW_FORMAT")
        MyQuery.SQL.AppendLine(",TABLE_ROWS")
        MyQuery.SQL.AppendLine(",AVG_ROW_LENGTH")
        MyQuery.SQL.AppendLine(",DATA_LENGTH")
        MyQuery.SQL.AppendLine(",MAX_DATA_LENGTH")
        MyQuery.SQL.AppendLine(",INDEX_LENGTH")
        MyQuery.SQL.AppendLine(",DATA_FREE")
        MyQuery.SQL.AppendLine(",AUTO_INCREMENT")
        MyQuery.SQL.AppendLine(",CREATE_TIME")
        MyQuery.SQL.AppendLine(",UPDATE_TIME")
        MyQuery.SQL.AppendLine(",CHECK_TIME")
        MyQuery.SQL.AppendLine(",TABLE_COLLATION")
        MyQuery.SQL.AppendLine(",CHECKSUM")
        MyQuery.SQL.AppendLine(",CREATE_OPTIONS")
        MyQuery.SQL.AppendLine(",TABLE_COMMENT")
        MyQuery.SQL.AppendLine("FROM")
        MyQuery.SQL.AppendLine(" information_schema.tables")
        MyQuery.SQL.AppendLine("where")
        MyQuery.SQL.AppendLine("table_schema=?table_schema")
        ' Keeps rows whose type contains SYSTEM VIEW anywhere, so plain tables (BASE TABLE) and
        ' ordinary views (VIEW) are excluded.
        MyQuery.SQL.AppendLine("and table_type like '%SYSTEM VIEW%'")
        MyQuery.SQL.AppendLine("order by")
        MyQuery.SQL.AppendLine(" table_name")
        MyQuery.DeclareAndSet("table_schema", DatabaseName)
        MyQuery.Execute()
        While Not MyQuery.Eof
            ' The view gets this collection as owner and its name at construction; _TableName is
            ' then set again from the same column.
            Dim LSystemView As New TMySystemView(Me, MyQuery.FieldAsString("table_name"))
            LSystemView._TableCatalog = MyQuery.FieldAsString("table_catalog")
            LSystemView._TableSchema = MyQuery.FieldAsString("table_schema")
            LSystemView._TableName = MyQuery.FieldAsString("table_name")
            LSystemView._TableType = MyQuery.FieldAsString("table_type")
            LSystemView._Engine = MyQuery.FieldAsString("engine")
            LSystemView._Version = MyQuery.FieldAsInteger("version")
            LSystemView._RowFormat = MyQuery.FieldAsString("row_format")
            LSystemView._TableRows = MyQuery.FieldAsInteger("table_rows")
            LSystemView._AvgRowLength = MyQuery.FieldAsInteger("avg_row_length")
            LSystemView._DataLength = MyQuery.FieldAsInteger("data_length")
            ' This column is read as text and parsed with Val, which returns a Double and gives 0
            ' for empty or non-numeric text, unlike the integer reads used for the other size
            ' columns.
            LSystemView._MaxDataLength = Val(MyQuery.FieldAsString("max_data_length"))
            LSystemView._IndexLength = MyQuery.FieldAsInteger("index_length")
            LSystemView._DataFree = MyQuery.FieldAsInteger("data_free")
            LSystemView._AutoIncrement = MyQuery.FieldAsInteger("auto_increment")
            LSystemView._CreateTime = MyQuery.FieldAsDateTime("create_time")
            LSystemView._UpdateTime = MyQuery.FieldAsDateTime("update_time")
            LSystemView._CheckTime = MyQuery.FieldAsDateTime("check_time")
            LSystemView._TableCollation = MyQuery.FieldAsString("table_collation")
            LSystemView._Checksum = MyQuery.FieldAsInteger("checksum")
            LSystemView._CreateOptions = MyQuery.FieldAsString("create_options")
            LSystemView._TableComment = MyQuery.FieldAsString("table_comment")
            ' Rows are added in the query's table_name order, so list positions follow view names.
            _List.Add(LSystemView)
            MyQuery.MoveNext()
        End While
        MyQuery.Close()
    End Sub

End Class
