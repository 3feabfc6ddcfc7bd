' Loads MySQL schema metadata from information_schema into in-memory lists of objects.
' TMyTableColumns.Refresh and the Refresh overrides of the TCustomMyObjects descendants share one
' flow. Each clears its list and builds a SELECT in the query's SQL text. It binds the schema
' (and, for columns, the table) as named values, then walks the rows with Eof and MoveNext. For
' each row it fills the Friend fields of one new object, and it closes the query at the end.
' Column lists reach their query through an IHasColumns owner, while event, function and procedure
' lists reach theirs through a TMyDatabase owner. Objects built on TCustomMyObject keep the query
' they were given and run SHOW CREATE through it whenever Source is read.
Imports MySql.Data
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds one row of information_schema.columns. Only TMyTableColumns.Refresh writes the Friend
''' fields below. The derived properties read the raw DATA_TYPE, COLUMN_TYPE and EXTRA strings, so
''' they need Refresh to have set those fields.
''' </summary>
Public Class TMyTableColumn
#Region "  Fields   "
    Friend _TableCatalog As String
    Friend _TableSchema As String
    Friend _TableName As String
    Friend _ColumnName As String
    Friend _OrdinalPosition As Integer
    Friend _ColumnDefault As String
    ''' <summary>
    ''' Kept as the text read from IS_NULLABLE, not turned into a Boolean, so callers compare the
    ''' string themselves.
    ''' </summary>
    Friend _IsNullable As String
    Friend _DataType As String
    Friend _CharacterMaximumLength As Integer
    Friend _CharacterOctetLength As Integer
    Friend _NumericPrecision As Integer
    Friend _NumericScale As Integer
    Friend _CharacterSetName As String
    Friend _CollationName As String
    ''' <summary>
    ''' Full type text such as "int(10) unsigned"; DataLength and Attribute parse this rather than
    ''' the bare DATA_TYPE.
    ''' </summary>
    Friend _ColumnType As String
    Friend _ColumnKey As String
    Friend _Extra As String
    Friend _Privileges As String
    Friend _ColumnComment As String
#End Region
#Region "  Properties   "
    ''' <summary>
    ''' Upper-cases DATA_TYPE first, so "varchar" and "VARCHAR" both match. Binary and blob types
    ''' count as strings here as well. Any name not listed, for example ENUM or JSON, falls through
    ''' to False.
    ''' </summary>
    Public ReadOnly Property IsString() As Boolean
        Get
            Dim s As String = Me._DataType.ToUpper
            If s.Equals("VARCHAR") Then Return True
            If s.Equals("CHAR") Then Return True
            If s.Equals("TEXT") Then Return True
            If s.Equals("TINYTEXT") Then Return True
            If s.Equals("MEDIUMTEXT") Then Return True
            If s.Equals("LONGTEXT") Then Return True
            If s.Equals("BINARY") Then Return True
            If s.Equals("VARBINARY") Then Return True
            If s.Equals("TINYBLOB") Then Return True
            If s.Equals("BLOB") Then Return True
            If s.Equals("MEDIUMBLOB") Then Return True
            If s.Equals("LONGBLOB") Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns the text between the first "(" and the next ")" of COLUMN_TYPE. For example,
    ''' "decimal(10,2)" splits to "10,2)" and then to "10,2". "enum('a','b')" gives "'a','b'". A
    ''' type without parentheses, such as "text", gives an empty string.
    ''' </summary>
    Public ReadOnly Property DataLength() As String
        Get
            If Me._ColumnType.Contains("(") = True Then
                Dim s As String = Me._ColumnType.Split("("c)(1)
                Return s.Split(")"c)(0)
            End If
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Attribute() As String
        Get
            ' "unsigned zerofill" is tested before plain "unsigned" because the longer text also
            ' contains the shorter one. Swapping the two lines would make zerofill columns report
            ' just "unsigned".
            If Me._ColumnType.Contains("unsigned zerofill") = True Then Return "unsigned zerofill"
            If Me._ColumnType.Contains("unsigned") = True Then Return "unsigned"
            ' Only reached when COLUMN_TYPE has no "unsigned". A column that is both unsigned and
            ' has this EXTRA text therefore reports only the unsigned attribute.
            If Me._Extra.Contains("on update CURRENT_TIMESTAMP") = True Then Return "on update CURRENT_TIMESTAMP"
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property AutoIncrement() As Boolean
        Get
            ' Plain substring test on EXTRA, so it is True whenever "auto_increment" appears
            ' anywhere in that text.
            Return Me._Extra.Contains("auto_increment")
        End Get
    End Property
    Public ReadOnly Property TableCatalog() As String
        Get
            Return Me._TableCatalog
        End Get
    End Property
    Public ReadOnly Property TableSchema() As String
        Get
            Return Me._TableSchema
        End Get
    End Property
    Public ReadOnly Property TableName() As String
        Get
            Return Me._TableName
        End Get
    End Property
    Public ReadOnly Property ColumnName() As String
        Get
            Return Me._ColumnName
        End Get
    End Property
    Public ReadOnly Property OrdinalPosition() As Integer
        Get
            Return Me._OrdinalPosition
        End Get
    End Property
    Public ReadOnly Property ColumnDefault() As String
        Get
            Return Me._ColumnDefault
        End Get
    End Property
    Public ReadOnly Property IsNullable() As String
        Get
            Return Me._IsNullable
        End Get
    End Property
    Public ReadOnly Property DataType() As String
        Get
            Return Me._DataType
        End Get
    End Property
    Public ReadOnly Property CharacterMaximumLength() As Integer
        Get
            Return Me._CharacterMaximumLength
        End Get
    End Property
    Public ReadOnly Property CharacterOctetLength() As Integer
        Get
            Return Me._CharacterOctetLength
        End Get
    End Property
    Public ReadOnly Property NumericPrecision() As Integer
        Get
            Return Me._NumericPrecision
        End Get
    End Property
    Public ReadOnly Property NumericScale() As Integer
        Get
            Return Me._NumericScale
        End Get
    End Property
    Public ReadOnly Property CharacterSetName() As String
        Get
            Return Me._CharacterSetName
        End Get
    End Property
    Public ReadOnly Property CollationName() As String
        Get
            Return Me._CollationName
        End Get
    End Property
    Public ReadOnly Property ColumnType() As String
        Get
            Return Me._ColumnType
        End Get
    End Property
    Public ReadOnly Property ColumnKey() As String
        Get
            Return Me._ColumnKey
        End Get
    End Property
    Public ReadOnly Property Extra() As String
        Get
            Return Me._Extra
        End Get
    End Property
    Public ReadOnly Property Privileges() As String
        Get
            Return Me._Privileges
        End Get
    End Property
    Public ReadOnly Property ColumnComment() As String
        Get
            Return Me._ColumnComment
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Ordered list of the columns of one table, named by the owner's TableSchema and TableName. It has
''' no query of its own and runs everything through the owner's.
''' </summary>
Public Class TMyTableColumns
#Region "   Fields"
    ''' <summary>
    ''' Rebuilt from scratch by each Refresh; positions match ORDINAL_POSITION order.
    ''' </summary>
    Private _List As List(Of TMyTableColumn)
    Private _Owner As IHasColumns
#End Region
#Region "   New"
    Friend Sub New(AOwner As IHasColumns)
        Me._List = New List(Of TMyTableColumn)
        Me._Owner = AOwner
    End Sub
#End Region
#Region "   Database - Search"
    ''' <summary>
    ''' Fetched from the owner on every access, so each step of Refresh acts on whatever the owner's
    ''' Query returns at that moment.
    ''' </summary>
    Private ReadOnly Property Query() As TMyQuery
        Get
            Return Me._Owner.Query
        End Get
    End Property
#End Region
#Region "   Methods"
    ''' <summary>
    ''' Replaces the list with the columns of the owner's table, in table order. It builds the
    ''' statement, binds schema and table, then reads rows until Eof, making one TMyTableColumn per
    ''' row.
    ''' </summary>
    Public Sub Refresh()
        ' Clearing first means a repeated Refresh replaces the list instead of appending to it. If
        ' Execute throws, the list stays empty and Close is never reached.
        Me._List.Clear()
        ' The SQL text is only ever appended to, so the query is cleared first to drop any
        ' statement left from an earlier use.
        Me.Query.Clear()
        Me.Query.SQL.AppendLine("select")
        Me.Query.SQL.AppendLine(" TABLE_CATALOG")
        Me.Query.SQL.AppendLine(",TABLE_SCHEMA")
        Me.Query.SQL.AppendLine(",TABLE_NAME")
        Me.Query.SQL.AppendLine(",COLUMN_NAME")
        Me.Query.SQL.AppendLine(",ORDINAL_POSITION")
        Me.Query.SQL.AppendLine(",COLUMN_DEFAULT")
        Me.Query.SQL.AppendLine(",IS_NULLABLE")
        Me.Query.SQL.AppendLine(",DATA_TYPE")
        Me.Query.SQL.AppendLine(",CHARACTER_MAXIMUM_LENGTH")
        Me.Query.SQL.AppendLine(",CHARACTER_OCTET_LENGTH")
        Me.Query.SQL.AppendLine(",NUMERIC_PRECISION")
        Me.Query.SQL.AppendLine(",NUMERIC_SCALE")
        Me.Query.SQL.AppendLine(",CHARACTER_SET_NAME")
        Me.Query.SQL.AppendLine(",COLLATION_NAME")
        Me.Query.SQL.AppendLine(",COLUMN_TYPE")
        Me.Query.SQL.AppendLine(",COLUMN_KEY")
        Me.Query.SQL.AppendLine(",EXTRA")
        Me.Query.SQL.AppendLine(",PRIVILEGES")
        Me.Query.SQL.AppendLine(",COLUMN_COMMENT")
        Me.Query.SQL.AppendLine("from")
        Me.Query.SQL.AppendLine(" information_schema.columns")
        Me.Query.SQL.AppendLine("where")
        ' Schema and table are passed as named values rather than pasted into the text, so quotes
        ' or other characters in the names cannot change the statement.
        Me.Query.SQL.AppendLine("table_schema=?table_schema")
        Me.Query.SQL.AppendLine("and table_name=?table_name")
        Me.Query.SQL.AppendLine("order by")
        ' Sorting by ORDINAL_POSITION makes Items(0) the table's first column and keeps list order
        ' equal to definition order.
        Me.Query.SQL.AppendLine(" ORDINAL_POSITION")
        ' The names given here match the ?table_schema and ?table_name markers in the SQL above;
        ' renaming one side alone would leave a marker unbound.
        Me.Query.DeclareAndSet("table_schema", Me._Owner.TableSchema)
        Me.Query.DeclareAndSet("table_name", Me._Owner.TableName)
        Me.Query.Execute()
        ' An unknown table or schema yields no rows, so the loop is skipped and Count stays 0.
        While Me.Query.Eof = False
            ' A new object per row, so entries never share state; its fields are set directly
            ' because the type has no setters.
            Dim MyTableColumn As New TMyTableColumn
            MyTableColumn._TableCatalog = Me.Query.FieldAsString("TABLE_CATALOG")
            MyTableColumn._TableSchema = Me.Query.FieldAsString("TABLE_SCHEMA")
            MyTableColumn._TableName = Me.Query.FieldAsString("TABLE_NAME")
            MyTableColumn._ColumnName = Me.Query.FieldAsString("COLUMN_NAME")
            MyTableColumn._OrdinalPosition = Me.Query.FieldAsInteger("ORDINAL_POSITION")
            MyTableColumn._ColumnDefault = Me.Query.FieldAsString("COLUMN_DEFAULT")
            MyTableColumn._IsNullable = Me.Query.FieldAsString("IS_NULLABLE")
            MyTableColumn._DataType = Me.Query.FieldAsString("DATA_TYPE")
            MyTableColumn._CharacterMaximumLength = Me.Query.FieldAsInteger("CHARACTER_MAXIMUM_LENGTH")
            MyTableColumn._CharacterOctetLength = Me.Query.FieldAsInteger("CHARACTER_OCTET_LENGTH")
            MyTableColumn._NumericPrecision = Me.Query.FieldAsInteger("NUMERIC_PRECISION")
            MyTableColumn._NumericScale = Me.Query.FieldAsInteger("NUMERIC_SCALE")
            MyTableColumn._CharacterSetName = Me.Query.FieldAsString("CHARACTER_SET_NAME")
            MyTableColumn._CollationName = Me.Query.FieldAsString("COLLATION_NAME")
            MyTableColumn._ColumnType = Me.Query.FieldAsString("COLUMN_TYPE")
            MyTableColumn._ColumnKey = Me.Query.FieldAsString("COLUMN_KEY")
            MyTableColumn._Extra = Me.Query.FieldAsString("EXTRA")
            MyTableColumn._Privileges = Me.Query.FieldAsString("PRIVILEGES")
            MyTableColumn._ColumnComment = Me.Query.FieldAsString("COLUMN_COMMENT")
            Me._List.Add(MyTableColumn)
            ' Advancing at the end of the body is what makes the loop finish; leaving it out would
            ' reread the first row forever.
            Me.Query.MoveNext()
        End While
        ' Closed only after every row has been copied into objects; the list does not depend on
        ' the open result afterwards.
        Me.Query.Close()
    End Sub
#End Region
#Region "    Properties"
    Public ReadOnly Property Count() As Integer
        Get
            Return Me._List.Count
        End Get
    End Property
    ''' <summary>
    ''' Zero-based index into the ordered list. Values outside 0 to Count-1 raise the List(Of T)
    ''' out-of-range exception.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal Index As Integer) As TMyTableColumn
        Get
            Return Me._List(Index)
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Base for named schema objects built by a TCustomMyObjects collection. The constructor copies the
''' query and database name from the collection. Each subclass supplies Source, normally by filling
''' _Source with a query.
''' </summary>
Public MustInherit Class TCustomMyObject
#Region "Fields"
    Private _ObjectName As String
    Private _MyQuery As TMyQuery
    Private _DatabaseName As String
    ''' <summary>
    ''' Written by subclasses right before Source returns it, so it only holds the text from the
    ''' latest read.
    ''' </summary>
    Protected _Source As String
#End Region
#Region "Properties"
    Public ReadOnly Property DatabaseName() As String
        Get
            Return Me._DatabaseName
        End Get
    End Property
    ''' <summary>
    ''' Subclasses decide how the definition text is obtained; the shown ones re-query on every
    ''' read.
    ''' </summary>
    Public MustOverride ReadOnly Property Source() As String
    Protected Friend ReadOnly Property MyQuery() As TMyQuery
        Get
            Return Me._MyQuery
        End Get
    End Property
#End Region
#Region "New and Destroy"
    ''' <summary>
    ''' DatabaseName is copied once here, so a later change in the owner's database is not seen by
    ''' objects already built.
    ''' </summary>
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        ' The object keeps the query it was given and uses it in its own InitSource. Reading
        ' Source while the owning collection's Refresh is still walking rows would therefore clear
        ' that query under the loop whenever both hold the same instance.
        Me._MyQuery = AOwner.MyQuery
        Me._ObjectName = AObjectName
        Me._DatabaseName = AOwner.DatabaseName
    End Sub
#End Region
#Region "Methods"
    Public ReadOnly Property ObjectName() As String
        Get
            Return Me._ObjectName
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Metadata of one trigger, with fields matching information_schema.triggers names. They are Friend
''' so that loading code in the same assembly can fill them. Source fetches the full statement on
''' demand.
''' </summary>
Public Class TMyTrigger
    Inherits TCustomMyObject
#Region "  Fields "
    Friend _TriggerCatalog As String
    Friend _TriggerSchema As String
    Friend _TriggerName As String
    Friend _EventManipulation As String
    Friend _EventObjectCatalog As String
    Friend _EventObjectSchema As String
    Friend _EventObjectTable As String
    Friend _ActionOrder As Integer
    Friend _ActionCondition As String
    Friend _ActionStatement As String
    Friend _ActionOrientation As String
    Friend _ActionTiming As String
    Friend _ActionReferenceOldTable As String
    Friend _ActionReferenceNewTable As String
    Friend _ActionReferenceOldRow As String
    Friend _ActionReferenceNewRow As String
    ''' <summary>
    ''' Kept as a Date; what a missing timestamp becomes depends on how the loader reads it.
    ''' </summary>
    Friend _Created As Date
    Friend _SqlMode As String
    Friend _Definer As String
    Friend _CharacterSetClient As String
    Friend _CollationConnection As String
    Friend _DatabaseCollation As String
#End Region
#Region "New and Destroy"
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)
    End Sub
#End Region
    ''' <summary>
    ''' Builds SHOW CREATE TRIGGER with schema and name wrapped in backticks. It runs the statement
    ''' and stores the "SQL Original Statement" column in _Source.
    ''' </summary>
    Private Sub InitSource()
        Me.MyQuery.Clear()
        ' Each backtick inside a name is doubled so the name stays one quoted identifier. For
        ' example, schema db and trigger a`b give show create trigger `db`.`a``b`. Identifiers
        ' cannot be bound as parameters, which is why the text is built here.
        Me.MyQuery.SQL.Append("show create trigger `").Append(Replace(Me.TriggerSchema, "`", "``")).Append("`.`").Append(Replace(Me.TriggerName, "`", "``")).Append("`")
        Me.MyQuery.Execute()
        ' Takes the statement column by its result-set name; a different column name from the
        ' server would leave this read failing or empty.
        _Source = Me.MyQuery.FieldAsString("SQL Original Statement")
        Me.MyQuery.Close()
    End Sub
    ''' <summary>
    ''' Runs a query on every read, with nothing cached, so reading Source twice means two server
    ''' round trips through the shared query.
    ''' </summary>
    Public Overrides ReadOnly Property Source() As String
        Get
            Me.InitSource()
            Return Me._Source
        End Get
    End Property
#Region "  Properties "
    Public ReadOnly Property TriggerCatalog() As String
        Get
            Return Me._TriggerCatalog
        End Get
    End Property
    Public ReadOnly Property TriggerSchema() As String
        Get
            Return Me._TriggerSchema
        End Get
    End Property
    Public ReadOnly Property TriggerName() As String
        Get
            Return Me._TriggerName
        End Get
    End Property
    Public ReadOnly Property EventManipulation() As String
        Get
            Return Me._EventManipulation
        End Get
    End Property
    Public ReadOnly Property EventObjectCatalog() As String
        Get
            Return Me._EventObjectCatalog
        End Get
    End Property
    Public ReadOnly Property EventObjectSchema() As String
        Get
            Return Me._EventObjectSchema
        End Get
    End Property
    Public ReadOnly Property EventObjectTable() As String
        Get
            Return Me._EventObjectTable
        End Get
    End Property
    Public ReadOnly Property ActionOrder() As Integer
        Get
            Return Me._ActionOrder
        End Get
    End Property
    Public ReadOnly Property ActionCondition() As String
        Get
            Return Me._ActionCondition
        End Get
    End Property
    Public ReadOnly Property ActionStatement() As String
        Get
            Return Me._ActionStatement
        End Get
    End Property
    Public ReadOnly Property ActionOrientation() As String
        Get
            Return Me._ActionOrientation
        End Get
    End Property
    Public ReadOnly Property ActionTiming() As String
        Get
            Return Me._ActionTiming
        End Get
    End Property
    Public ReadOnly Property ActionReferenceOldTable() As String
        Get
            Return Me._ActionReferenceOldTable
        End Get
    End Property
    Public ReadOnly Property ActionReferenceNewTable() As String
        Get
            Return Me._ActionReferenceNewTable
        End Get
    End Property
    Public ReadOnly Property ActionReferenceOldRow() As String
        Get
            Return Me._ActionReferenceOldRow
        End Get
    End Property
    Public ReadOnly Property ActionReferenceNewRow() As String
        Get
            Return Me._ActionReferenceNewRow
        End Get
    End Property
    Public ReadOnly Property Created() As Date
        Get
            Return Me._Created
        End Get
    End Property
    Public ReadOnly Property SqlMode() As String
        Get
            Return Me._SqlMode
        End Get
    End Property
    Public ReadOnly Property Definer() As String
        Get
            Return Me._Definer
        End Get
    End Property
    Public ReadOnly Property CharacterSetClient() As String
        Get
            Return Me._CharacterSetClient
        End Get
    End Property
    Public ReadOnly Property CollationConnection() As String
        Get
            Return Me._CollationConnection
        End Get
    End Property
    Public ReadOnly Property DatabaseCollation() As String
        Get
            Return Me._DatabaseCollation
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Base for per-database lists of schema objects. It keeps the list and the owning database, while
''' each subclass's Refresh decides which rows become which objects. Query, connection and database
''' name always come through the owner.
''' </summary>
Public MustInherit Class TCustomMyObjects
#Region "   Fields"
    Protected Friend _DatabaseName As String
    ''' <summary>
    ''' Typed as the base class, so Items returns TCustomMyObject and callers cast to the concrete
    ''' type of the collection.
    ''' </summary>
    Protected _List As List(Of TCustomMyObject)
    Protected Friend _Owner As TMyDatabase
#End Region
#Region "   New"
    Friend Sub New(ByVal AOwner As TMyDatabase)
        Me._List = New List(Of TCustomMyObject)
        Me._Owner = AOwner
    End Sub
#End Region
#Region "   Database - Command"
    Public MustOverride Sub Refresh()
#End Region
#Region "    Properties"
    ''' <summary>
    ''' Read live from the owner, unlike the copy each object takes in its constructor.
    ''' </summary>
    Public ReadOnly Property DatabaseName() As String
        Get
            Return Me._Owner.DatabaseName
        End Get
    End Property
    ''' <summary>
    ''' Handed to every object these collections create, so the collection and its objects run their
    ''' SQL through what this returns.
    ''' </summary>
    Friend ReadOnly Property MyQuery() As TMyQuery
        Get
            Return Me._Owner.MyQuery
        End Get
    End Property
    Friend ReadOnly Property Connection() As TMySession
        Get
            Return Me._Owner.Connection
        End Get
    End Property
    ''' <summary>
    ''' Zero-based; Refresh sorts by name, so index order follows that sort.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal Index As Integer) As TCustomMyObject
        Get
            Return Me._List(Index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return Me._List.Count
        End Get
    End Property
#End Region
End Class

''' <summary>
''' List of the scheduled events of the owner's database, loaded by Refresh from
''' information_schema.events.
''' </summary>
Public Class TMyEvents
    Inherits TCustomMyObjects
#Region "   New"
    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub
#End Region
#Region "   Database - Command"
    ''' <summary>
    ''' Replaces the list with one TMyEvent per event in the current database. It follows the same
    ''' clear, build, bind, read and close sequence as the other Refresh methods.
    ''' </summary>
    Public Overrides Sub Refresh()
        Me._List.Clear()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" event_catalog")
        Me.MyQuery.SQL.AppendLine(",event_schema")
        Me.MyQuery.SQL.AppendLine(",event_name")
        Me.MyQuery.SQL.AppendLine(",definer")
        Me.MyQuery.SQL.AppendLine(",time_zone")
        Me.MyQuery.SQL.AppendLine(",event_body")
        Me.MyQuery.SQL.AppendLine(",event_definition")
        Me.MyQuery.SQL.AppendLine(",event_type")
        Me.MyQuery.SQL.AppendLine(",execute_at")
        Me.MyQuery.SQL.AppendLine(",interval_value")
        Me.MyQuery.SQL.AppendLine(",interval_field")
        Me.MyQuery.SQL.AppendLine(",sql_mode")
        Me.MyQuery.SQL.AppendLine(",starts")
        Me.MyQuery.SQL.AppendLine(",ends")
        Me.MyQuery.SQL.AppendLine(",status")
        Me.MyQuery.SQL.AppendLine(",on_completion")
        Me.MyQuery.SQL.AppendLine(",created")
        Me.MyQuery.SQL.AppendLine(",last_altered")
        Me.MyQuery.SQL.AppendLine(",last_executed")
        Me.MyQuery.SQL.AppendLine(",event_comment")
        Me.MyQuery.SQL.AppendLine(",originator")
        Me.MyQuery.SQL.AppendLine(",character_set_client")
        Me.MyQuery.SQL.AppendLine(",collation_connection")
        Me.MyQuery.SQL.AppendLine(",database_collation")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" information_schema.events")
        Me.MyQuery.SQL.AppendLine("where")
        ' Filters on the database name bound below, so events of other schemas are never loaded.
        Me.MyQuery.SQL.AppendLine("event_schema=?event_schema")
        ' Sorting by schema then name puts events in name order, since the schema is fixed by the
        ' filter.
        Me.MyQuery.SQL.AppendLine("order by")
        Me.MyQuery.SQL.AppendLine(" event_schema")
        Me.MyQuery.SQL.AppendLine(",event_name")
        ' DatabaseName is read from the owner at this moment, so Refresh picks up a change of
        ' database made on the owner.
        Me.MyQuery.DeclareAndSet("event_schema", Me.DatabaseName)
        Me.MyQuery.Execute()
        While Me.MyQuery.Eof = False
            ' The event name also becomes ObjectName through the base constructor, so both hold
            ' the same text.
            Dim [Event] As New TMyEvent(Me, Me.MyQuery.FieldAsString("event_name"))
            [Event]._EventCatalog = Me.MyQuery.FieldAsString("event_catalog")
            [Event]._EventSchema = Me.MyQuery.FieldAsString("event_schema")
            [Event]._EventName = Me.MyQuery.FieldAsString("event_name")
            [Event]._Definer = Me.MyQuery.FieldAsString("definer")
            [Event]._TimeZone = Me.MyQuery.FieldAsString("time_zone")
            [Event]._EventBody = Me.MyQuery.FieldAsString("event_body")
            [Event]._EventDefinition = Me.MyQuery.FieldAsString("event_definition")
            [Event]._EventType = Me.MyQuery.FieldAsString("event_type")
            ' The date columns are read with FieldAsDateTime; how a NULL is represented depends on
            ' that method.
            [Event]._ExecuteAt = Me.MyQuery.FieldAsDateTime("execute_at")
            [Event]._IntervalValue = Me.MyQuery.FieldAsString("interval_value")
            [Event]._IntervalField = Me.MyQuery.FieldAsString("interval_field")
            [Event]._SqlMode = Me.MyQuery.FieldAsString("sql_mode")
            [Event]._Starts = Me.MyQuery.FieldAsDateTime("starts")
            [Event]._Ends = Me.MyQuery.FieldAsDateTime("ends")
            [Event]._Status = Me.MyQuery.FieldAsString("status")
            [Event]._OnCompletion = Me.MyQuery.FieldAsString("on_completion")
            [Event]._Created = Me.MyQuery.FieldAsDateTime("created")
            [Event]._LastAltered = Me.MyQuery.FieldAsDateTime("last_altered")
            [Event]._LastExecuted = Me.MyQuery.FieldAsDateTime("last_executed")
            [Event]._EventComment = Me.MyQuery.FieldAsString("event_comment")
            ' Originator is the only integer read for events; the rest are strings or dates.
            [Event]._Originator = Me.MyQuery.FieldAsInteger("originator")
            [Event]._CharacterSetClient = Me.MyQuery.FieldAsString("character_set_client")
            [Event]._CollationConnection = Me.MyQuery.FieldAsString("collation_connection")
            [Event]._DatabaseCollation = Me.MyQuery.FieldAsString("database_collation")
            Me._List.Add([Event])
            Me.MyQuery.MoveNext()
        End While
        Me.MyQuery.Close()
    End Sub
#End Region
End Class

''' <summary>
''' List of the stored functions of the owner's database, read from information_schema.routines.
''' </summary>
Public Class TMyFunctions
    Inherits TCustomMyObjects
#Region "New and Destroy"
    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Same sequence as TMyProcedures.Refresh. The only difference in the SQL is the routine_type
    ''' filter, which keeps procedures out of this list.
    ''' </summary>
    Public Overrides Sub Refresh()
        Me._List.Clear()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" SPECIFIC_NAME")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_CATALOG")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_SCHEMA")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_NAME")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_TYPE")
        Me.MyQuery.SQL.AppendLine(",DATA_TYPE")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_MAXIMUM_LENGTH")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_OCTET_LENGTH")
        Me.MyQuery.SQL.AppendLine(",NUMERIC_PRECISION")
        Me.MyQuery.SQL.AppendLine(",NUMERIC_SCALE")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_NAME")
        Me.MyQuery.SQL.AppendLine(",COLLATION_NAME")
        Me.MyQuery.SQL.AppendLine(",DTD_IDENTIFIER")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_BODY")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_DEFINITION")
        Me.MyQuery.SQL.AppendLine(",EXTERNAL_NAME")
        Me.MyQuery.SQL.AppendLine(",EXTERNAL_LANGUAGE")
        Me.MyQuery.SQL.AppendLine(",PARAMETER_STYLE")
        Me.MyQuery.SQL.AppendLine(",IS_DETERMINISTIC")
        Me.MyQuery.SQL.AppendLine(",SQL_DATA_ACCESS")
        Me.MyQuery.SQL.AppendLine(",SQL_PATH")
        Me.MyQuery.SQL.AppendLine(",SECURITY_TYPE")
        Me.MyQuery.SQL.AppendLine(",CREATED")
        Me.MyQuery.SQL.AppendLine(",LAST_ALTERED")
        Me.MyQuery.SQL.AppendLine(",SQL_MODE")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_COMMENT")
        Me.MyQuery.SQL.AppendLine(",DEFINER")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        Me.MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        Me.MyQuery.SQL.AppendLine(",DATABASE_COLLATION")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" information_schema.routines")
        Me.MyQuery.SQL.AppendLine("where")
        Me.MyQuery.SQL.AppendLine("routine_schema=?routine_schema")
        ' A literal filter, not a bound value, because it is fixed for this class.
        Me.MyQuery.SQL.AppendLine("and routine_type='FUNCTION'")
        Me.MyQuery.SQL.AppendLine("order by")
        Me.MyQuery.SQL.AppendLine(" routine_name")
        Me.MyQuery.DeclareAndSet("routine_schema", Me.DatabaseName)
        Me.MyQuery.Execute()
        While Me.MyQuery.Eof = False
            ' Construction takes routine_name, so ObjectName and _RoutineName carry the same
            ' value.
            Dim Func As New TMyFunction(Me, Me.MyQuery.FieldAsString("routine_name"))
            Func._SpecificName = Me.MyQuery.FieldAsString("specific_name")
            Func._RoutineCatalog = Me.MyQuery.FieldAsString("routine_catalog")
            Func._RoutineSchema = Me.MyQuery.FieldAsString("routine_schema")
            Func._RoutineName = Me.MyQuery.FieldAsString("routine_name")
            Func._RoutineType = Me.MyQuery.FieldAsString("routine_type")
            Func._DataType = Me.MyQuery.FieldAsString("data_type")
            Func._CharacterMaximumLength = Me.MyQuery.FieldAsInteger("character_maximum_length")
            Func._CharacterOctetLength = Me.MyQuery.FieldAsInteger("character_octet_length")
            Func._NumericPrecision = Me.MyQuery.FieldAsInteger("numeric_precision")
            Func._NumericScale = Me.MyQuery.FieldAsInteger("numeric_scale")
            Func._CharacterSetName = Me.MyQuery.FieldAsString("character_set_name")
            Func._CollationName = Me.MyQuery.FieldAsString("collation_name")
            Func._DtdIdentifier = Me.MyQuery.FieldAsString("dtd_identifier")
            Func._RoutineBody = Me.MyQuery.FieldAsString("routine_body")
            Func._RoutineDefinition = Me.MyQuery.FieldAsString("routine_definition")
            Func._ExternalName = Me.MyQuery.FieldAsString("external_name")
            Func._ExternalLanguage = Me.MyQuery.FieldAsString("external_language")
            Func._ParameterStyle = Me.MyQuery.FieldAsString("parameter_style")
            Func._IsDeterministic = Me.MyQuery.FieldAsString("is_deterministic")
            Func._SqlDataAccess = Me.MyQuery.FieldAsString("sql_data_access")
            Func._SqlPath = Me.MyQuery.FieldAsString("sql_path")
            Func._SecurityType = Me.MyQuery.FieldAsString("security_type")
            Func._Created = Me.MyQuery.FieldAsDateTime("created")
            Func._LastAltered = Me.MyQuery.FieldAsDateTime("last_altered")
            Func._SqlMode = Me.MyQuery.FieldAsString("sql_mode")
            Func._RoutineComment = Me.MyQuery.FieldAsString("routine_comment")
            Func._Definer = Me.MyQuery.FieldAsString("definer")
            Func._CharacterSetClient = Me.MyQuery.FieldAsString("character_set_client")
            Func._CollationConnection = Me.MyQuery.FieldAsString("collation_connection")
            Func._DatabaseCollation = Me.MyQuery.FieldAsString("database_collation")
            Me._List.Add(Func)
            Me.MyQuery.MoveNext()
        End While
        Me.MyQuery.Close()
    End Sub
#End Region
End Class
''' <summary>
''' List of the stored procedures of the owner's database. It shares its SQL and field mapping with
''' TMyFunctions, so a change to one usually needs the same change in the other.
''' </summary>
Public Class TMyProcedures
    Inherits TCustomMyObjects
#Region "New and Destroy"
    Friend Sub New(ByVal AOwner As TMyDatabase)
        MyBase.New(AOwner)
    End Sub
#End Region
#Region "Methods"
    Public Overrides Sub Refresh()
        Me._List.Clear()
        Me.MyQuery.Clear()
        Me.MyQuery.SQL.AppendLine("select")
        Me.MyQuery.SQL.AppendLine(" SPECIFIC_NAME")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_CATALOG")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_SCHEMA")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_NAME")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_TYPE")
        Me.MyQuery.SQL.AppendLine(",DATA_TYPE")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_MAXIMUM_LENGTH")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_OCTET_LENGTH")
        Me.MyQuery.SQL.AppendLine(",NUMERIC_PRECISION")
        Me.MyQuery.SQL.AppendLine(",NUMERIC_SCALE")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_NAME")
        Me.MyQuery.SQL.AppendLine(",COLLATION_NAME")
        Me.MyQuery.SQL.AppendLine(",DTD_IDENTIFIER")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_BODY")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_DEFINITION")
        Me.MyQuery.SQL.AppendLine(",EXTERNAL_NAME")
        Me.MyQuery.SQL.AppendLine(",EXTERNAL_LANGUAGE")
        Me.MyQuery.SQL.AppendLine(",PARAMETER_STYLE")
        Me.MyQuery.SQL.AppendLine(",IS_DETERMINISTIC")
        Me.MyQuery.SQL.AppendLine(",SQL_DATA_ACCESS")
        Me.MyQuery.SQL.AppendLine(",SQL_PATH")
        Me.MyQuery.SQL.AppendLine(",SECURITY_TYPE")
        Me.MyQuery.SQL.AppendLine(",CREATED")
        Me.MyQuery.SQL.AppendLine(",LAST_ALTERED")
        Me.MyQuery.SQL.AppendLine(",SQL_MODE")
        Me.MyQuery.SQL.AppendLine(",ROUTINE_COMMENT")
        Me.MyQuery.SQL.AppendLine(",DEFINER")
        Me.MyQuery.SQL.AppendLine(",CHARACTER_SET_CLIENT")
        Me.MyQuery.SQL.AppendLine(",COLLATION_CONNECTION")
        Me.MyQuery.SQL.AppendLine(",DATABASE_COLLATION")
        Me.MyQuery.SQL.AppendLine("from")
        Me.MyQuery.SQL.AppendLine(" information_schema.routines")
        Me.MyQuery.SQL.AppendLine("where")
        Me.MyQuery.SQL.AppendLine("routine_schema=?routine_schema")
        ' The only line that sets this class apart from TMyFunctions; with it, functions never
        ' appear here.
        Me.MyQuery.SQL.AppendLine("and routine_type='PROCEDURE'")
        Me.MyQuery.SQL.AppendLine("order by")
        Me.MyQuery.SQL.AppendLine(" routine_name")
        Me.MyQuery.DeclareAndSet("routine_schema", Me.DatabaseName)
        Me.MyQuery.Execute()
        While Me.MyQuery.Eof = False
            ' One TMyProcedure per row, named by routine_name, with its query and database name
            ' taken from this collection.
            Dim Proc As New TMyProcedure(Me, Me.MyQuery.FieldAsString("routine_name"))
            Proc._SpecificName = Me.MyQuery.FieldAsString("specific_name")
            Proc._RoutineCatalog = Me.MyQuery.FieldAsString("routine_catalog")
            Proc._RoutineSchema = Me.MyQuery.FieldAsString("routine_schema")
            Proc._RoutineName = Me.MyQuery.FieldAsString("routine_name")
            Proc._RoutineType = Me.MyQuery.FieldAsString("routine_type")
            Proc._DataType = Me.MyQuery.FieldAsString("data_type")
            Proc._CharacterMaximumLength = Me.MyQuery.FieldAsInteger("character_maximum_length")
            Proc._CharacterOctetLength = Me.MyQuery.FieldAsInteger("character_octet_length")
            Proc._NumericPrecision = Me.MyQuery.FieldAsInteger("numeric_precision")
            Proc._NumericScale = Me.MyQuery.FieldAsInteger("numeric_scale")
            Proc._CharacterSetName = Me.MyQuery.FieldAsString("character_set_name")
            Proc._CollationName = Me.MyQuery.FieldAsString("collation_name")
            Proc._DtdIdentifier = Me.MyQuery.FieldAsString("dtd_identifier")
            Proc._RoutineBody = Me.MyQuery.FieldAsString("routine_body")
            Proc._RoutineDefinition = Me.MyQuery.FieldAsString("routine_definition")
            Proc._ExternalName = Me.MyQuery.FieldAsString("external_name")
            Proc._ExternalLanguage = Me.MyQuery.FieldAsString("external_language")
            Proc._ParameterStyle = Me.MyQuery.FieldAsString("parameter_style")
            Proc._IsDeterministic = Me.MyQuery.FieldAsString("is_deterministic")
            Proc._SqlDataAccess = Me.MyQuery.FieldAsString("sql_data_access")
            Proc._SqlPath = Me.MyQuery.FieldAsString("sql_path")
            Proc._SecurityType = Me.MyQuery.FieldAsString("security_type")
            Proc._Created = Me.MyQuery.FieldAsDateTime("created")
            Proc._LastAltered = Me.MyQuery.FieldAsDateTime("last_altered")
            Proc._SqlMode = Me.MyQuery.FieldAsString("sql_mode")
            Proc._RoutineComment = Me.MyQuery.FieldAsString("routine_comment")
            Proc._Definer = Me.MyQuery.FieldAsString("definer")
            Proc._CharacterSetClient = Me.MyQuery.FieldAsString("character_set_client")
            Proc._CollationConnection = Me.MyQuery.FieldAsString("collation_connection")
            Proc._DatabaseCollation = Me.MyQuery.FieldAsString("database_collation")
            Me._List.Add(Proc)
            Me.MyQuery.MoveNext()
        End While
        Me.MyQuery.Close()
    End Sub
#End Region
End Class
