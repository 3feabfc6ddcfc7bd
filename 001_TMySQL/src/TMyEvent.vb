' Holds one MySQL scheduled event as loaded by TMyEvents.Refresh, which fills the Friend fields
' directly from an information_schema.events row. The object keeps a reference to its collection.
' Through TCustomMyObject it also has the query and database name handed over at construction.
' Source runs SHOW CREATE EVENT through that query on each read and returns the statement text.
Imports MySql.Data
Imports MySql.Data.MySqlClient
#Region "    TMyEvent"
Public Class TMyEvent
    Inherits TCustomMyObject
#Region "Fields"
    ''' <summary>
    ''' Set from the owner passed to the constructor.
    ''' </summary>
    Private _Events As TMyEvents
    Friend _EventCatalog As String
    Friend _EventSchema As String
    Friend _EventName As String
    Friend _Definer As String
    Friend _TimeZone As String
    Friend _EventBody As String
    Friend _EventDefinition As String
    Friend _EventType As String
    ''' <summary>
    ''' ExecuteAt, Starts, Ends and the other Date fields come from FieldAsDateTime in
    ''' TMyEvents.Refresh.
    ''' </summary>
    Friend _ExecuteAt As Date
    Friend _IntervalValue As String
    Friend _IntervalField As String
    Friend _SqlMode As String
    Friend _Starts As Date
    Friend _Ends As Date
    Friend _Status As String
    Friend _OnCompletion As String
    Friend _Created As Date
    Friend _LastAltered As Date
    Friend _LastExecuted As Date
    Friend _EventComment As String
    Friend _Originator As Integer
    Friend _CharacterSetClient As String
    Friend _CollationConnection As String
    Friend _DatabaseCollation As String
#End Region
#Region "Properties"
    Public ReadOnly Property EventCatalog() As String
        Get
            Return _EventCatalog
        End Get
    End Property
    Public ReadOnly Property EventSchema() As String
        Get
            Return _EventSchema
        End Get
    End Property
    Public ReadOnly Property EventName() As String
        Get
            Return _EventName
        End Get
    End Property
    Public ReadOnly Property Definer() As String
        Get
            Return _Definer
        End Get
    End Property
    Public ReadOnly Property TimeZone() As String
        Get
            Return _TimeZone
        End Get
    End Property
    Public ReadOnly Property EventBody() As String
        Get
            Return _EventBody
        End Get
    End Property
    Public ReadOnly Property EventDefinition() As String
        Get
            Return _EventDefinition
        End Get
    End Property
    Public ReadOnly Property EventType() As String
        Get
            Return _EventType
        End Get
    End Property
    Public ReadOnly Property ExecuteAt() As Date
        Get
            Return _ExecuteAt
        End Get
    End Property
    Public ReadOnly Property IntervalValue() As String
        Get
            Return _IntervalValue
        End Get
    End Property
    Public ReadOnly Property IntervalField() As String
        Get
            Return _IntervalField
        End Get
    End Property
    Public ReadOnly Property SqlMode() As String
        Get
            Return _SqlMode
        End Get
    End Property
    Public ReadOnly Property Starts() As Date
        Get
            Return _Starts
        End Get
    End Property
    Public ReadOnly Property Ends() As Date
        Get
            Return _Ends
        End Get
    End Property
    Public ReadOnly Property Status() As String
        Get
            Return _Status
        End Get
    End Property
    Public ReadOnly Property OnCompletion() As String
        Get
            Return _OnCompletion
        End Get
    End Property
    Public ReadOnly Property Created() As Date
        Get
            Return _Created
        End Get
    End Property
    Public ReadOnly Property LastAltered() As Date
        Get
            Return _LastAltered
        End Get
    End Property
    Public ReadOnly Property LastExecuted() As Date
        Get
            Return _LastExecuted
        End Get
    End Property
    Public ReadOnly Property EventComment() As String
        Get
            Return _EventComment
        End Get
    End Property
    Public ReadOnly Property Originator() As Integer
        Get
            Return _Originator
        End Get
    End Property
    Public ReadOnly Property CharacterSetClient() As String
        Get
            Return _CharacterSetClient
        End Get
    End Property
    Public ReadOnly Property CollationConnection() As String
        Get
            Return _CollationConnection
        End Get
    End Property
    Public ReadOnly Property DatabaseCollation() As String
        Get
            Return _DatabaseCollation
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The base call copies the query and database name first, then the owner is stored here as the
    ''' events collection.
    ''' </summary>
    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)
        Me._Events = AOwner
    End Sub
    ''' <summary>
    ''' Builds the SHOW CREATE EVENT text, runs it and keeps the "Create Event" column in _Source.
    ''' It clears the query first because SQL is only appended to.
    ''' </summary>
    Friend Sub InitSource()
        Me.MyQuery.Clear()
        ' Doubling backticks keeps a name like a`b one identifier: `db`.`a``b`. The names are
        ' quoted in the text because identifiers cannot be bound as values.
        Me.MyQuery.SQL.Append("show create event `").Append(Replace(Me.EventSchema, "`", "``")).Append("`.`").Append(Replace(Me.EventName, "`", "``")).Append("`")
        Me.MyQuery.Execute()
        _Source = Me.MyQuery.FieldAsString("Create Event")
        Me.MyQuery.Close()
    End Sub
    ''' <summary>
    ''' Calls InitSource on every read, so the text is always fresh but costs one query each time.
    ''' </summary>
    Public Overrides ReadOnly Property Source() As String
        Get
            Me.InitSource()
            Return Me._Source
        End Get
    End Property
End Class
#End Region
