''' <summary>
''' Wraps stored functions and stored procedures behind one contract, so callers can read routine
''' metadata, fill an argument list, run the routine and read results back. Both classes get their
''' metadata through Friend fields set from outside and expose it read-only. Both run through the
''' inherited shared query, whose command they borrow. Execute always goes SetParam, execute,
''' SetResult, then clears the parameters and CommandText. A function is called as a SELECT
''' expression with ?name placeholders, while a procedure is called by name as a stored procedure.
''' Reading Source runs a fresh SHOW CREATE query every time.
''' </summary>
Public Interface IMyRoutine
    ReadOnly Property Arguments() As TMyArguments
    ReadOnly Property Query() As TMyQuery
    ReadOnly Property RoutineType() As String
    ReadOnly Property RoutineSchema() As String
    ReadOnly Property RoutineName() As String
    ReadOnly Property RoutineComment() As String
    ReadOnly Property Definer() As String
    ReadOnly Property RoutineDefinition() As String

    Sub Execute()
    ReadOnly Property SQLText() As String
End Interface


''' <summary>
''' One stored function, constructed with an owner collection and a name; its metadata is filled in
''' afterwards through the Friend fields below, not by the constructor.
''' </summary>
Public Class TMyFunction
    Inherits TCustomMyObject
    Implements IMyRoutine

    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)

        ' The argument list is created here with this routine as its parent. SetParam, SetResult
        ' and GetArgumentString all walk it, so its order sets the order of parameters and of the
        ' placeholders in SQLText.
        _Arguments = New TMyArguments(Me)
    End Sub

    ''' <summary>
    ''' Loads the CREATE FUNCTION text into the inherited _Source through the shared query. Clear
    ''' drops any earlier SQL so only this statement runs, and Close is called once the single field
    ''' has been read.
    ''' </summary>
    Private Sub InitSource()
        MyQuery.Clear()
        ' Backticks quote schema and routine name as identifiers, built from RoutineSchema and
        ' RoutineName, so those fields must be set before Source is read.
        MyQuery.SQL.Append("show create function `").Append(RoutineSchema).Append("`.`").Append(RoutineName).Append("`")
        MyQuery.Execute()

        _Source = MyQuery.FieldAsString("Create Function")

        MyQuery.Close()
    End Sub

    ''' <summary>
    ''' Every read makes a server round trip and replaces whatever result MyQuery held, so callers
    ''' that need the text more than once should keep their own copy.
    ''' </summary>
    Public Overrides ReadOnly Property Source() As String
        Get
            InitSource()

            '初期化されているはず
            Return _Source
        End Get
    End Property


    ''' <summary>
    ''' Metadata columns for the routine, declared Friend so loading code in the same assembly can
    ''' assign them directly. The properties below only return them, and unassigned fields keep
    ''' their type defaults.
    ''' </summary>
    Friend _SpecificName As String
    Friend _RoutineCatalog As String
    Friend _RoutineSchema As String
    Friend _RoutineName As String
    Friend _RoutineType As String
    Friend _DataType As String
    Friend _CharacterMaximumLength As Integer
    Friend _CharacterOctetLength As Integer
    Friend _NumericPrecision As Integer
    Friend _NumericScale As Integer
    Friend _CharacterSetName As String
    Friend _CollationName As String
    Friend _DtdIdentifier As String
    Friend _RoutineBody As String
    Friend _RoutineDefinition As String
    Friend _ExternalName As String
    Friend _ExternalLanguage As String
    Friend _ParameterStyle As String
    Friend _IsDeterministic As String
    Friend _SqlDataAccess As String
    Friend _SqlPath As String
    Friend _SecurityType As String
    Friend _Created As Date
    Friend _LastAltered As Date
    Friend _SqlMode As String
    Friend _RoutineComment As String
    Friend _Definer As String
    Friend _CharacterSetClient As String
    Friend _CollationConnection As String
    Friend _DatabaseCollation As String


    Public ReadOnly Property SpecificName() As String
        Get
            Return _SpecificName
        End Get
    End Property

    Public ReadOnly Property RoutineCatalog() As String
        Get
            Return _RoutineCatalog
        End Get
    End Property


    ''' <summary>
    ''' Used together with RoutineName by both SQLText and InitSource, so it must be set before
    ''' Execute or Source is used.
    ''' </summary>
    Public ReadOnly Property RoutineSchema() As String Implements IMyRoutine.RoutineSchema
        Get
            Return _RoutineSchema
        End Get
    End Property

    Public ReadOnly Property RoutineName() As String Implements IMyRoutine.RoutineName
        Get
            Return _RoutineName
        End Get
    End Property

    Public ReadOnly Property RoutineType() As String Implements IMyRoutine.RoutineType
        Get
            Return _RoutineType
        End Get
    End Property

    Public ReadOnly Property DataType() As String
        Get
            Return _DataType
        End Get
    End Property

    Public ReadOnly Property CharacterMaximumLength() As Integer
        Get
            Return _CharacterMaximumLength
        End Get
    End Property

    Public ReadOnly Property CharacterOctetLength() As Integer
        Get
            Return _CharacterOctetLength
        End Get
    End Property

    Public ReadOnly Property NumericPrecision() As Integer
        Get
            Return _NumericPrecision
        End Get
    End Property

    Public ReadOnly Property NumericScale() As Integer
        Get
            Return _NumericScale
        End Get
    End Property

    Public ReadOnly Property CharacterSetName() As String
        Get
            Return _CharacterSetName
        End Get
    End Property

    Public ReadOnly Property CollationName() As String
        Get
            Return _CollationName
        End Get
    End Property

    Public ReadOnly Property DtdIdentifier() As String
        Get
            Return _DtdIdentifier
        End Get
    End Property

    Public ReadOnly Property RoutineBody() As String
        Get
            Return _RoutineBody
        End Get
    End Property

    Public ReadOnly Property RoutineDefinition() As String Implements IMyRoutine.RoutineDefinition
        Get
            Return _RoutineDefinition
        End Get
    End Property

    Public ReadOnly Property ExternalName() As String
        Get
            Return _ExternalName
        End Get
    End Property

    Public ReadOnly Property ExternalLanguage() As String
        Get
            Return _ExternalLanguage
        End Get
    End Property

    Public ReadOnly Property ParameterStyle() As String
        Get
            Return _ParameterStyle
        End Get
    End Property

    Public ReadOnly Property IsDeterministic() As String
        Get
            Return _IsDeterministic
        End Get
    End Property

    Public ReadOnly Property SqlDataAccess() As String
        Get
            Return _SqlDataAccess
        End Get
    End Property

    Public ReadOnly Property SqlPath() As String
        Get
            Return _SqlPath
        End Get
    End Property

    Public ReadOnly Property SecurityType() As String
        Get
            Return _SecurityType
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

    Public ReadOnly Property SqlMode() As String
        Get
            Return _SqlMode
        End Get
    End Property

    Public ReadOnly Property RoutineComment() As String Implements IMyRoutine.RoutineComment
        Get
            Return _RoutineComment
        End Get
    End Property

    Public ReadOnly Property Definer() As String Implements IMyRoutine.Definer
        Get
            Return _Definer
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

    Private _Arguments As TMyArguments
    Public ReadOnly Property Arguments() As TMyArguments Implements IMyRoutine.Arguments
        Get
            Return _Arguments
        End Get
    End Property

    ''' <summary>
    ''' Hands out the inherited shared query, so Execute drives the same command object that
    ''' InitSource and every other MyQuery user work with.
    ''' </summary>
    Public ReadOnly Property Query() As TMyQuery Implements IMyRoutine.Query
        Get
            Return MyQuery
        End Get
    End Property

    ''' <summary>
    ''' Builds the call as a SELECT expression. Example: schema db1, name f, arguments a (IN), b
    ''' (IN) and a RETURNS entry give select `db1`.`f`(?a,?b). With no arguments the parentheses
    ''' stay empty.
    ''' </summary>
    Public ReadOnly Property SQLText() As String Implements IMyRoutine.SQLText
        Get
            Return "select `" & RoutineSchema & "`.`" & RoutineName & "`(" & GetArgumentString() & ")"
        End Get
    End Property

    Public Sub Execute() Implements IMyRoutine.Execute
        With Query.Command

            '[W] SQL文と、パラメタの設定をする
            .CommandText = SQLText
            ' Text, not StoredProcedure, because the whole call is written out in SQLText as a
            ' SELECT expression.
            .CommandType = CommandType.Text
            ' Parameters are rebuilt from Arguments on every call, so the values set on Arguments
            ' since the last call are the ones sent. Their names match the ?name placeholders in
            ' SQLText.
            SetParam(Query.Command)

            '[W] 実行
            _dr = .ExecuteReader()

            '[R] 処理後、結果セットを取得する
            SetResult(Query.Command)

            ' Clearing afterwards leaves neither parameters nor text on the shared command, so a
            ' later statement through MyQuery does not carry this call's parameters.
            .Parameters.Clear()
            .CommandText = String.Empty
        End With
    End Sub

    ''' <summary>
    ''' The reader from the last Execute is kept in a field so SetResult can read the returned row
    ''' from it; SetResult closes it.
    ''' </summary>
    Private _dr As MySql.Data.MySqlClient.MySqlDataReader

    ''' <summary>
    ''' Copies results back into Arguments by walking the command's parameters in order and matching
    ''' each one to an argument by its name.
    ''' </summary>
    Private Sub SetResult(ByRef ACmd As MySql.Data.MySqlClient.MySqlCommand)
        For intC As Integer = 0 To ACmd.Parameters.Count - 1
            ' SetParam adds the RETURNS parameter without a name, so its lookup is the one
            ' expected to come back Nothing and take the reader branch below.
            Dim ma As TMyArgument = _Arguments(ACmd.Parameters(intC).ParameterName)

            If ma Is Nothing = True Then
                ' The function value is read from column 0 of the result set into ReturnArg, and
                ' the reader is then closed, so it is read only for that parameter.
                Do While _dr.Read()
                    '一件しかない
                    _Arguments.ReturnArg.Value = _dr(0)
                Loop
                _dr.Close()
            Else
                ' IN, OUT and INOUT parameters all copy their Value back; for IN this is the value
                ' that was sent.
                ma.Value = ACmd.Parameters(intC).Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the command's parameter list with one MySqlParameter per argument, in list order,
    ''' taking the direction from ParameterMode.
    ''' </summary>
    Private Sub SetParam(ByRef ACmd As MySql.Data.MySqlClient.MySqlCommand)
        ACmd.Parameters.Clear()

        For intC As Integer = 0 To _Arguments.Count - 1
            Dim mp As New MySql.Data.MySqlClient.MySqlParameter

            ' ParameterMode is compared as exact, case-sensitive text against the four upper-case
            ' mode names.
            Select Case _Arguments(intC).ParameterMode
                Case "IN"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    mp.Direction = ParameterDirection.Input
                    mp.Value = _Arguments(intC).Value

                Case "OUT"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    ' OUT sends no value; after execution the value sits on the parameter, and
                    ' SetResult copies it back.
                    mp.Direction = ParameterDirection.Output

                Case "INOUT"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    mp.Direction = ParameterDirection.InputOutput
                    mp.Value = _Arguments(intC).Value

                ' The return slot gets a direction but no name, and that is what lets SetResult
                ' tell it apart from the named arguments.
                Case "RETURNS"
                    mp.Direction = ParameterDirection.ReturnValue

            End Select

            ACmd.Parameters.Add(mp)
        Next
    End Sub


    ''' <summary>
    ''' Joins the argument names into the placeholder list for SQLText, skipping RETURNS entries.
    ''' Example: a, RETURNS, b gives ?a,?b.
    ''' </summary>
    Private Function GetArgumentString() As String
        Dim msResult As String = String.Empty

        For intC As Integer = 0 To _Arguments.Count - 1
            '最後のRETURNSを含んではならない
            If _Arguments(intC).ParameterMode = "RETURNS" Then Continue For

            ' Checking the result length instead of intC means a RETURNS entry skipped before the
            ' first real argument still leaves no leading comma.
            If msResult.Length = 0 Then
                msResult = "?" & _Arguments(intC).ParameterName
            Else
                msResult &= ",?" & _Arguments(intC).ParameterName
            End If

        Next

        Return msResult
    End Function

End Class


''' <summary>
''' Stored procedure counterpart of TMyFunction. It has the same metadata and Source handling, but
''' it is invoked by name as a stored procedure and takes every result from the parameters rather
''' than from a result set.
''' </summary>
Public Class TMyProcedure
    Inherits TCustomMyObject
    Implements IMyRoutine

    Friend Sub New(ByVal AOwner As TCustomMyObjects, ByVal AObjectName As String)
        MyBase.New(AOwner, AObjectName)

        _Arguments = New TMyArguments(Me)
    End Sub

    ''' <summary>
    ''' Mirrors the function version, but issues SHOW CREATE PROCEDURE and reads the Create
    ''' Procedure column.
    ''' </summary>
    Private Sub InitSource()
        MyQuery.Clear()
        MyQuery.SQL.Append("show create procedure `").Append(RoutineSchema).Append("`.`").Append(RoutineName).Append("`")
        MyQuery.Execute()

        _Source = MyQuery.FieldAsString("Create Procedure")

        MyQuery.Close()
    End Sub

    ''' <summary>
    ''' Runs a fresh query on every read, replacing MyQuery's current result.
    ''' </summary>
    Public Overrides ReadOnly Property Source() As String
        Get
            InitSource()

            '初期化されているはず
            Return _Source
        End Get
    End Property


    ''' <summary>
    ''' The same metadata set as TMyFunction, filled through Friend access and returned unchanged by
    ''' the properties below.
    ''' </summary>
    Friend _SpecificName As String
    Friend _RoutineCatalog As String
    Friend _RoutineSchema As String
    Friend _RoutineName As String
    Friend _RoutineType As String
    Friend _DataType As String
    Friend _CharacterMaximumLength As Integer
    Friend _CharacterOctetLength As Integer
    Friend _NumericPrecision As Integer
    Friend _NumericScale As Integer
    Friend _CharacterSetName As String
    Friend _CollationName As String
    Friend _DtdIdentifier As String
    Friend _RoutineBody As String
    Friend _RoutineDefinition As String
    Friend _ExternalName As String
    Friend _ExternalLanguage As String
    Friend _ParameterStyle As String
    Friend _IsDeterministic As String
    Friend _SqlDataAccess As String
    Friend _SqlPath As String
    Friend _SecurityType As String
    Friend _Created As Date
    Friend _LastAltered As Date
    Friend _SqlMode As String
    Friend _RoutineComment As String
    Friend _Definer As String
    Friend _CharacterSetClient As String
    Friend _CollationConnection As String
    Friend _DatabaseCollation As String


    Public ReadOnly Property SpecificName() As String
        Get
            Return _SpecificName
        End Get
    End Property

    Public ReadOnly Property RoutineCatalog() As String
        Get
            Return _RoutineCatalog
        End Get
    End Property


    Public ReadOnly Property RoutineSchema() As String Implements IMyRoutine.RoutineSchema
        Get
            Return _RoutineSchema
        End Get
    End Property

    Public ReadOnly Property RoutineName() As String Implements IMyRoutine.RoutineName
        Get
            Return _RoutineName
        End Get
    End Property

    Public ReadOnly Property RoutineType() As String Implements IMyRoutine.RoutineType
        Get
            Return _RoutineType
        End Get
    End Property

    Public ReadOnly Property DataType() As String
        Get
            Return _DataType
        End Get
    End Property

    Public ReadOnly Property CharacterMaximumLength() As Integer
        Get
            Return _CharacterMaximumLength
        End Get
    End Property

    Public ReadOnly Property CharacterOctetLength() As Integer
        Get
            Return _CharacterOctetLength
        End Get
    End Property

    Public ReadOnly Property NumericPrecision() As Integer
        Get
            Return _NumericPrecision
        End Get
    End Property

    Public ReadOnly Property NumericScale() As Integer
        Get
            Return _NumericScale
        End Get
    End Property

    Public ReadOnly Property CharacterSetName() As String
        Get
            Return _CharacterSetName
        End Get
    End Property

    Public ReadOnly Property CollationName() As String
        Get
            Return _CollationName
        End Get
    End Property

    Public ReadOnly Property DtdIdentifier() As String
        Get
            Return _DtdIdentifier
        End Get
    End Property

    Public ReadOnly Property RoutineBody() As String
        Get
            Return _RoutineBody
        End Get
    End Property

    Public ReadOnly Property RoutineDefinition() As String Implements IMyRoutine.RoutineDefinition
        Get
            Return _RoutineDefinition
        End Get
    End Property

    Public ReadOnly Property ExternalName() As String
        Get
            Return _ExternalName
        End Get
    End Property

    Public ReadOnly Property ExternalLanguage() As String
        Get
            Return _ExternalLanguage
        End Get
    End Property

    Public ReadOnly Property ParameterStyle() As String
        Get
            Return _ParameterStyle
        End Get
    End Property

    Public ReadOnly Property IsDeterministic() As String
        Get
            Return _IsDeterministic
        End Get
    End Property

    Public ReadOnly Property SqlDataAccess() As String
        Get
            Return _SqlDataAccess
        End Get
    End Property

    Public ReadOnly Property SqlPath() As String
        Get
            Return _SqlPath
        End Get
    End Property

    Public ReadOnly Property SecurityType() As String
        Get
            Return _SecurityType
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

    Public ReadOnly Property SqlMode() As String
        Get
            Return _SqlMode
        End Get
    End Property

    Public ReadOnly Property RoutineComment() As String Implements IMyRoutine.RoutineComment
        Get
            Return _RoutineComment
        End Get
    End Property

    Public ReadOnly Property Definer() As String Implements IMyRoutine.Definer
        Get
            Return _Definer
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

    Private _Arguments As TMyArguments
    Public ReadOnly Property Arguments() As TMyArguments Implements IMyRoutine.Arguments
        Get
            Return _Arguments
        End Get
    End Property

    Public ReadOnly Property Query() As TMyQuery Implements IMyRoutine.Query
        Get
            Return MyQuery
        End Get
    End Property

    ''' <summary>
    ''' Only the quoted, qualified name is given. With CommandType.StoredProcedure the connector
    ''' builds the call from the parameter list, so no placeholders are written. Example: schema
    ''' db1, name p gives `db1`.`p`.
    ''' </summary>
    Public ReadOnly Property SQLText() As String Implements IMyRoutine.SQLText
        Get
            Return "`" & RoutineSchema & "`.`" & RoutineName & "`"
        End Get
    End Property

    ''' <summary>
    ''' No reader is opened here: ExecuteNonQuery runs the procedure, and OUT and INOUT values are
    ''' found on the parameters afterwards. Any result sets the procedure produces are not read.
    ''' </summary>
    Public Sub Execute() Implements IMyRoutine.Execute
        With Query.Command
            '[W] SQL文と、パラメタの設定をする
            .CommandText = SQLText
            .CommandType = CommandType.StoredProcedure
            SetParam(Query.Command)

            '[W] 実行
            .ExecuteNonQuery()

            '[R] 処理後、結果セットを取得する
            SetResult(Query.Command)

            ' CommandType stays StoredProcedure; TMyQuery.Execute and TMyFunction.Execute set
            ' their own.
            .Parameters.Clear()
            .CommandText = String.Empty
        End With
    End Sub

    ''' <summary>
    ''' Copies every parameter's Value back into the argument of the same name, IN parameters
    ''' included, so each argument ends up holding what the command held after the call.
    ''' </summary>
    Private Sub SetResult(ByRef ACmd As MySql.Data.MySqlClient.MySqlCommand)
        For intC As Integer = 0 To ACmd.Parameters.Count - 1
            Dim ma As TMyArgument = _Arguments(ACmd.Parameters(intC).ParameterName)

            ' Relies on each parameter name matching an argument; SetParam gives every IN, OUT and
            ' INOUT parameter its argument's name.
            ma.Value = ACmd.Parameters(intC).Value
        Next
    End Sub

    ''' <summary>
    ''' Same mapping as in TMyFunction: one parameter per argument in list order, named by
    ''' ParameterName, with the direction taken from ParameterMode.
    ''' </summary>
    Private Sub SetParam(ByRef ACmd As MySql.Data.MySqlClient.MySqlCommand)
        ACmd.Parameters.Clear()

        For intC As Integer = 0 To _Arguments.Count - 1
            Dim mp As New MySql.Data.MySqlClient.MySqlParameter

            Select Case _Arguments(intC).ParameterMode
                Case "IN"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    mp.Direction = ParameterDirection.Input
                    mp.Value = _Arguments(intC).Value

                Case "OUT"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    mp.Direction = ParameterDirection.Output

                Case "INOUT"
                    mp.ParameterName = _Arguments(intC).ParameterName
                    mp.Direction = ParameterDirection.InputOutput
                    mp.Value = _Arguments(intC).Value

                Case "RETURNS"
                    mp.Direction = ParameterDirection.ReturnValue

            End Select

            ACmd.Parameters.Add(mp)
        Next
    End Sub

    Private Function GetArgumentString() As String
        Dim msResult As String = String.Empty

        For intC As Integer = 0 To _Arguments.Count - 1

            If intC = 0 Then
                msResult = "?" & _Arguments(intC).ParameterName
            Else
                msResult &= ",?" & _Arguments(intC).ParameterName
            End If

        Next

        Return msResult
    End Function

End Class
