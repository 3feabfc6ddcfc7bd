''' <summary>
''' Collects the views of one database from information_schema.views, which holds only views, so no
''' type filter is needed. Refresh clears the inherited list, binds the owner's DatabaseName through
''' the shared MyQuery, and builds one TMyView per row in name order. Each view gets its definition,
''' options, definer and character set settings.
''' </summary>
Public Class TMyViews
    Inherits TCustomMyObjects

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
        MyQuery.SQL.AppendLine(",VIEW_DEFINITION")
        MyQuery.SQL.AppendLine(",CHECK_OPTION")
        MyQuery.SQL.AppendLine(",IS_UPDATABLE")
        MyQuery.SQL.AppendLine(",DEFINER")
        MyQuery.SQL.AppendLine(",SECURITY_TYPE")
        MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        MyQuery.SQL.AppendLine("FROM")
        MyQuery.SQL.AppendLine(" information_schema.views")
        MyQuery.SQL.AppendLine("where")
        ' Returns only the owning database's views; the query sorts them by name, which is also
        ' their order in the list.
        MyQuery.SQL.AppendLine("table_schema=?table_schema")
        MyQuery.SQL.AppendLine("order by")
        MyQuery.SQL.AppendLine(" table_name")
        MyQuery.DeclareAndSet("table_schema", DatabaseName)
        MyQuery.Execute()
        While Not MyQuery.Eof
            Dim LView As New TMyView(Me, MyQuery.FieldAsString("table_name"))
            LView._TableCatalog = MyQuery.FieldAsString("table_catalog")
            LView._TableSchema = MyQuery.FieldAsString("table_schema")
            LView._TableName = MyQuery.FieldAsString("table_name")
            ' The definition is copied as the server returns it, without parsing.
            LView._ViewDefinition = MyQuery.FieldAsString("view_definition")
            LView._CheckOption = MyQuery.FieldAsString("check_option")
            ' Kept as the text returned for is_updatable, not converted to Boolean.
            LView._IsUpdatable = MyQuery.FieldAsString("is_updatable")
            LView._Definer = MyQuery.FieldAsString("definer")
            LView._SecurityType = MyQuery.FieldAsString("security_type")
            LView._CharacterSetClient = MyQuery.FieldAsString("character_set_client")
            LView._CollationConnection = MyQuery.FieldAsString("collation_connection")
            _List.Add(LView)
            MyQuery.MoveNext()
        End While
        MyQuery.Close()
    End Sub

End Class
