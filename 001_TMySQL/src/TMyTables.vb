''' <summary>
''' Collects the tables of one database. Refresh overrides the inherited collection method: it
''' clears the inherited list and runs a name-ordered query on information_schema.tables for the
''' owner's DatabaseName through the shared MyQuery. Each row becomes a TMyTable with every catalog
''' column copied in. The columns and mapping are the same as in TMySystemViews.Refresh; only the
''' table_type filter differs.
''' </summary>
Public Class TMyTables
    Inherits TCustomMyObjects

    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub

    Public Overrides Sub Refresh()
        _List.Clear()
        MyQuery.Clear()
        MyQuery.SQL.AppendLine("select")
        MyQuery.SQL.AppendLine(" table_catalog")
        MyQuery.SQL.AppendLine(",table_schema")
        MyQuery.SQL.AppendLine(",table_name")
        MyQuery.SQL.AppendLine(",table_type")
        MyQuery.SQL.AppendLine(",engine")
        MyQuery.SQL.AppendLine(",version")
        MyQuery.SQL.AppendLine(",row_format")
        MyQuery.SQL.AppendLine(",table_rows")
        MyQuery.SQL.AppendLine(",avg_row_length")
        MyQuery.SQL.AppendLine(",data_length")
        MyQuery.SQL.AppendLine(",max_data_length")
        MyQuery.SQL.AppendLine(",index_length")
        MyQuery.SQL.AppendLine(",data_free")
        MyQuery.SQL.AppendLine(",auto_increment")
        MyQuery.SQL.AppendLine(",create_time")
        MyQuery.SQL.AppendLine(",update_time")
        MyQuery.SQL.AppendLine(",check_time")
        MyQuery.SQL.AppendLine(",table_collation")
        MyQuery.SQL.AppendLine(",checksum")
        MyQuery.SQL.AppendLine(",create_options")
        MyQuery.SQL.AppendLine(",table_comment")
        MyQuery.SQL.AppendLine("from")
        MyQuery.SQL.AppendLine(" information_schema.tables")
        MyQuery.SQL.AppendLine("where")
        MyQuery.SQL.AppendLine("table_schema=?table_schema")
        ' A substring match on TABLE: BASE TABLE qualifies, while VIEW and SYSTEM VIEW contain no
        ' TABLE and are left to the view collections.
        MyQuery.SQL.AppendLine("and table_type like '%TABLE%'")
        MyQuery.SQL.AppendLine("order by")
        MyQuery.SQL.AppendLine(" table_name")
        ' Binds the owner database's name to ?table_schema, so only that schema's rows come back.
        MyQuery.DeclareAndSet("table_schema", DatabaseName)
        MyQuery.Execute()
        While Not MyQuery.Eof
            ' The constructor takes this collection as owner and the name; _TableName below
            ' repeats the same value.
            Dim Table As New TMyTable(Me, MyQuery.FieldAsString("table_name"))
            Table._TableCatalog = MyQuery.FieldAsString("table_catalog")
            Table._TableSchema = MyQuery.FieldAsString("table_schema")
            Table._TableName = MyQuery.FieldAsString("table_name")
            Table._TableType = MyQuery.FieldAsString("table_type")
            Table._Engine = MyQuery.FieldAsString("engine")
            Table._Version = MyQuery.FieldAsInteger("version")
            Table._RowFormat = MyQuery.FieldAsString("row_format")
            Table._TableRows = MyQuery.FieldAsInteger("table_rows")
            Table._AvgRowLength = MyQuery.FieldAsInteger("avg_row_length")
            Table._DataLength = MyQuery.FieldAsInteger("data_length")
            ' Parsed with Val into a Double, which turns empty or non-numeric text into 0, rather
            ' than read as an integer like the other sizes.
            Table._MaxDataLength = Val(MyQuery.FieldAsString("max_data_length"))
            Table._IndexLength = MyQuery.FieldAsInteger("index_length")
            Table._DataFree = MyQuery.FieldAsInteger("data_free")
            Table._AutoIncrement = MyQuery.FieldAsInteger("auto_increment")
            Table._CreateTime = MyQuery.FieldAsDateTime("create_time")
            Table._UpdateTime = MyQuery.FieldAsDateTime("update_time")
            Table._CheckTime = MyQuery.FieldAsDateTime("check_time")
            Table._TableCollation = MyQuery.FieldAsString("table_collation")
            Table._Checksum = MyQuery.FieldAsInteger("checksum")
            Table._CreateOptions = MyQuery.FieldAsString("create_options")
            Table._TableComment = MyQuery.FieldAsString("table_comment")
            ' Appended in query order, so list positions follow table names.
            _List.Add(Table)
            MyQuery.MoveNext()
        End While
        MyQuery.Close()
    End Sub

End Class
