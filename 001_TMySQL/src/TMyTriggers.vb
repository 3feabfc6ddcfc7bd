''' <summary>
''' Triggers defined in one database, ordered by trigger name.
''' </summary>
Public Class TMyTriggers
    Inherits TCustomMyObjects

    ''' <summary>
    ''' Friend limits construction to code in the same assembly, and the owning database is handed
    ''' to the base class, which the DatabaseName filter in Refresh relies on.
    ''' </summary>
    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub

    ''' <summary>
    ''' Emptying the list first means a failing query leaves it empty rather than holding the
    ''' previous triggers.
    ''' </summary>
    Public Overrides Sub Refresh()
        _List.Clear()
        ' Resets the shared query before any text is added, so the AppendLine calls below build a
        ' fresh statement rather than extending one left over from an earlier use.
        MyQuery.Clear()
        ' Every column read in the loop below must appear in this select list, so a column added
        ' to TMyTrigger needs a line here as well as an assignment there.
        MyQuery.SQL.AppendLine("SELECT")
        MyQuery.SQL.AppendLine(" TRIGGER_CATALOG")
        MyQuery.SQL.AppendLine(",TRIGGER_SCHEMA")
        MyQuery.SQL.AppendLine(",TRIGGER_NAME")
        MyQuery.SQL.AppendLine(",EVENT_MANIPULATION")
        MyQuery.SQL.AppendLine(",EVENT_OBJECT_CATALOG")
        MyQuery.SQL.AppendLine(",EVENT_OBJECT_SCHEMA")
        MyQuery.SQL.AppendLine(",EVENT_OBJECT_TABLE")
        MyQuery.SQL.AppendLine(",ACTION_ORDER")
        MyQuery.SQL.AppendLine(",ACTION_CONDITION")
        MyQuery.SQL.AppendLine(",ACTION_STATEMENT")
        MyQuery.SQL.AppendLine(",ACTION_ORIENTATION")
        MyQuery.SQL.AppendLine(",ACTION_TIMING")
        MyQuery.SQL.AppendLine(",ACTION_REFERENCE_OLD_TABLE")
        MyQuery.SQL.AppendLine(",ACTION_REFERENCE_NEW_TABLE")
        MyQuery.SQL.AppendLine(",ACTION_REFERENCE_OLD_ROW")
        MyQuery.SQL.AppendLine(",ACTION_REFERENCE_NEW_ROW")
        MyQuery.SQL.AppendLine(",CREATED")
        MyQuery.SQL.AppendLine(",SQL_MODE")
        MyQuery.SQL.AppendLine(",DEFINER")
        MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        MyQuery.SQL.AppendLine(",DATABASE_COLLATION")
        MyQuery.SQL.AppendLine("FROM")
        MyQuery.SQL.AppendLine(" information_schema.triggers")
        MyQuery.SQL.AppendLine("where")
        ' Filters on the trigger's own schema. event_object_schema, the schema of the table it
        ' fires on, is read but not filtered.
        MyQuery.SQL.AppendLine("trigger_schema=?trigger_schema")
        MyQuery.SQL.AppendLine("ORDER BY")
        MyQuery.SQL.AppendLine(" TRIGGER_NAME")
        ' The schema name is bound as the ?trigger_schema parameter rather than spliced into the
        ' SQL text, and it must be declared before Execute runs the statement.
        MyQuery.DeclareAndSet("trigger_schema", DatabaseName)
        MyQuery.Execute()
        ' Rows arrive sorted by TRIGGER_NAME and are appended in that order, which keeps the list
        ' ordered by name; a schema with no triggers leaves the loop unentered and the list empty.
        While Not MyQuery.Eof
            ' The trigger takes this list as its owner and its name at construction, and the
            ' remaining fields are then filled straight from the current row.
            Dim LTrigger As New TMyTrigger(Me, MyQuery.FieldAsString("TRIGGER_NAME"))
            LTrigger._TriggerCatalog = MyQuery.FieldAsString("trigger_catalog")
            LTrigger._TriggerSchema = MyQuery.FieldAsString("trigger_schema")
            LTrigger._TriggerName = MyQuery.FieldAsString("trigger_name")
            LTrigger._EventManipulation = MyQuery.FieldAsString("event_manipulation")
            LTrigger._EventObjectCatalog = MyQuery.FieldAsString("event_object_catalog")
            LTrigger._EventObjectSchema = MyQuery.FieldAsString("event_object_schema")
            LTrigger._EventObjectTable = MyQuery.FieldAsString("event_object_table")
            ' ACTION_ORDER ranks triggers that share the same table, event and timing.
            LTrigger._ActionOrder = MyQuery.FieldAsInteger("action_order")
            LTrigger._ActionCondition = MyQuery.FieldAsString("action_condition")
            LTrigger._ActionStatement = MyQuery.FieldAsString("action_statement")
            LTrigger._ActionOrientation = MyQuery.FieldAsString("action_orientation")
            LTrigger._ActionTiming = MyQuery.FieldAsString("action_timing")
            LTrigger._ActionReferenceOldTable = MyQuery.FieldAsString("action_reference_old_table")
            LTrigger._ActionReferenceNewTable = MyQuery.FieldAsString("action_reference_new_table")
            LTrigger._ActionReferenceOldRow = MyQuery.FieldAsString("action_reference_old_row")
            LTrigger._ActionReferenceNewRow = MyQuery.FieldAsString("action_reference_new_row")
            LTrigger._Created = MyQuery.FieldAsDateTime("created")
            LTrigger._SqlMode = MyQuery.FieldAsString("sql_mode")
            LTrigger._Definer = MyQuery.FieldAsString("definer")
            LTrigger._CharacterSetClient = MyQuery.FieldAsString("character_set_client")
            LTrigger._CollationConnection = MyQuery.FieldAsString("collation_connection")
            LTrigger._DatabaseCollation = MyQuery.FieldAsString("database_collation")
            ' Adding only after every field is set keeps half-filled triggers out of the list.
            _List.Add(LTrigger)
            ' Advancing here is what lets Eof eventually turn true and end the loop.
            MyQuery.MoveNext()
        End While
        ' The query is closed after the last row so the shared object can be reused by the next
        ' Refresh.
        MyQuery.Close()
    End Sub

End Class
