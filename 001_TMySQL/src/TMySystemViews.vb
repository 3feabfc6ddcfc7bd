''' <summary>
''' System views of one database, read from information_schema.tables.
''' </summary>
Public Class TMySystemViews
    Inherits TCustomMyObjects

    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub

    ''' <summary>
    ''' The list is emptied before the query runs, so a failing query leaves it empty rather than
    ''' stale.
    ''' </summary>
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
        ' Only rows whose type contains SYSTEM VIEW. Ordinary views are read by TMyViews and
        ' tables by TMyTables.
        MyQuery.SQL.AppendLine("and table_type like '%SYSTEM VIEW%'")
        MyQuery.SQL.AppendLine("order by")
        MyQuery.SQL.AppendLine(" table_name")
        ' The database name is bound as a parameter and never spliced into the SQL text.
        MyQuery.DeclareAndSet("table_schema", DatabaseName)
        MyQuery.Execute()
        While Not MyQuery.Eof
            ' The constructor gets the name, and _TableName is set again below to the same value.
            Dim LTable As New TMySystemView(Me, MyQuery.FieldAsString("table_name"))
            LTable._TableCatalog = MyQuery.FieldAsString("table_catalog")
            LTable._TableSchema = MyQuery.FieldAsString("table_schema")
            LTable._TableName = MyQuery.FieldAsString("table_name")
            LTable._TableType = MyQuery.FieldAsString("table_type")
            LTable._Engine = MyQuery.FieldAsString("engine")
            LTable._Version = MyQuery.FieldAsInteger("version")
            LTable._RowFormat = MyQuery.FieldAsString("row_format")
            LTable._TableRows = MyQuery.FieldAsInteger("table_rows")
            LTable._AvgRowLength = MyQuery.FieldAsInteger("avg_row_length")
            LTable._DataLength = MyQuery.FieldAsInteger("data_length")
            LTable._MaxDataLength = Val(MyQuery.FieldAsString("max_data_length"))
            LTable._IndexLength = MyQuery.FieldAsInteger("index_length")
            LTable._DataFree = MyQuery.FieldAsInteger("data_free")
            LTable._AutoIncrement = MyQuery.FieldAsInteger("auto_increment")
            LTable._CreateTime = MyQuery.FieldAsDateTime("create_time")
            LTable._UpdateTime = MyQuery.FieldAsDateTime("update_time")
            LTable._CheckTime = MyQuery.FieldAsDateTime("check_time")
            LTable._TableCollation = MyQuery.FieldAsString("table_collation")
            LTable._Checksum = MyQuery.FieldAsInteger("checksum")
            LTable._CreateOptions = MyQuery.FieldAsString("create_options")
            LTable._TableComment = MyQuery.FieldAsString("table_comment")
            _List.Add(LTable)
            MyQuery.MoveNext()
        End While
        MyQuery.Close()
    End Sub

End Class
