''' <summary>
''' Loads and serves the parameter list of one stored routine, whose schema, name and type come from
''' the owning IMyRoutine. Refresh borrows the owner's TMyQuery, resets it, runs one parameterised
''' query on information_schema.parameters and rebuilds the list in position order. The counting and
''' lookup properties read only that in-memory list, so they show the state of the last Refresh and
''' are empty before the first one.
''' </summary>
Public Class TMyArguments

    Private _List As List(Of TMyArgument)
    Private _Owner As IMyRoutine

    #Region "Methods"

    Friend Sub New(ByVal AOwner As IMyRoutine)
        MyBase.New()
        _List = New List(Of TMyArgument)
        _Owner = AOwner
    End Sub

    ''' <summary>
    ''' The query is shared with the owner rather than created here, so Refresh clears and reuses
    ''' the owner's query object.
    ''' </summary>
    Private ReadOnly Property Query() As TMyQuery
        Get
            Return _Owner.Query
        End Get
    End Property

    Public Sub Refresh()
        _List.Clear()
        Query.Clear()
        Query.SQL.AppendLine("select")
        Query.SQL.AppendLine(" parameter_name")
        Query.SQL.AppendLine(",data_type")
        ' Length is the character limit for string types and the numeric precision otherwise:
        ' varchar(30) gives 30, and decimal(10,2) gives 10 with numeric_scale 2.
        Query.SQL.AppendLine(",case when character_maximum_length is null then numeric_precision else character_maximum_length end as arg_length")
        Query.SQL.AppendLine(",numeric_scale")
        Query.SQL.AppendLine(",parameter_mode")
        Query.SQL.AppendLine("from")
        Query.SQL.AppendLine(" information_schema.parameters")
        Query.SQL.AppendLine("where")
        Query.SQL.AppendLine("specific_schema=?schema_name")
        Query.SQL.AppendLine("and specific_name=?procedure_name")
        Query.SQL.AppendLine("and routine_type=?routine_type")
        Query.SQL.AppendLine("order by")
        ' The boolean key sorts rows that have a position (false, 0) ahead of any with a null
        ' position (true, 1), then orders by position.
        Query.SQL.AppendLine(" ordinal_position is null")
        Query.SQL.AppendLine(",ordinal_position ")
        Query.DeclareAndSet("schema_name", _Owner.RoutineSchema)
        Query.DeclareAndSet("procedure_name", _Owner.RoutineName)
        Query.DeclareAndSet("routine_type", _Owner.RoutineType)
        Query.Execute()
        While Not Query.Eof
            Dim Arg As New TMyArgument
            Arg._ParameterName = Query.FieldAsString("parameter_name")
            Arg._DataType = Query.FieldAsString("data_type")
            Arg._ArgLength = Query.FieldAsInteger("arg_length")
            Arg._NumericScale = Query.FieldAsInteger("numeric_scale")
            Arg._ParameterMode = Query.FieldAsString("parameter_mode")
            _List.Add(Arg)
            Query.MoveNext()
        End While
        Query.Close()
    End Sub

    #End Region

    #Region "Properties"

    Public ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the first argument whose mode reads "RETURNS", meaning its stored mode was empty;
    ''' returns Nothing if there is none, for example before Refresh.
    ''' </summary>
    Public ReadOnly Property ReturnArg() As TMyArgument
        Get
            For Each Arg As TMyArgument In _List
                If Arg.ParameterMode = "RETURNS" Then Return Arg
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The index is not checked here; outside 0 to Count-1 the List(Of T) indexer throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property Items(ByVal Index As Integer) As TMyArgument
        Get
            Return _List(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the parameter at this position for an Integer, else the first parameter with
    ''' exactly this name, or Nothing.
    ''' </summary>
    Default Public ReadOnly Property ItemByName(ByVal AName As Object) As TMyArgument
        Get
            ' Only a boxed Integer counts as a position; any other value, including another
            ' numeric type, goes to the name search.
            If TypeOf AName Is Integer Then Return Items(AName)
            For Each Arg As TMyArgument In _List
                If Arg.ParameterName = AName Then Return Arg
            Next
            Return Nothing
        End Get
    End Property

    #End Region

End Class
