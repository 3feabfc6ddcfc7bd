' Wraps one MySqlCommand with a SQL text buffer, parameters and a forward-only cursor. The caller
' sets Session, calls Clear, appends text to SQL, declares or sets parameters, and then calls
' Execute. Execute classifies the text by its first keyword and does one of three things: it fills
' a DataSet for SELECT, SHOW and EXPLAIN, runs INSERT, UPDATE, DELETE and REPLACE inside a
' transaction, or runs anything else directly. Results are read from the first table through Eof,
' MoveNext and the Field accessors, or dumped whole through DataSetText. Driver errors are
' rethrown as EMySQLQueryException with the original error as the inner exception.
Imports MySql.Data.MySqlClient


Public Class TMyQuery
    Implements IDisposable

#Region "내부 변수 및 개체"
    ''' <summary>
    ''' Holds the row count of the last SELECT, or the ExecuteNonQuery result for other statements;
    ''' it is reset to 0 at each Execute.
    ''' </summary>
    Private _AffectedRows As Integer = 0
    Private _Session As TMySession
    Private _SQL As New Text.StringBuilder
    Private _Command As New MySqlCommand
    Private _Eof As Boolean
    Private _DataAdapter As MySqlDataAdapter
    Private _DataSet As DataSet
    ''' <summary>
    ''' Zero-based cursor position in Tables(0), reset to 0 by each SELECT.
    ''' </summary>
    Private _Index As Integer
#End Region

#Region "Property : 커맨드"
    Public ReadOnly Property Command() As MySqlCommand
        Get
            Return _Command
        End Get
    End Property
#End Region

#Region "SQL문의 변수를 해제"
    Public Sub DeleteVariable(ByVal AVariableName As String)
        Try
            _Command.Parameters.RemoveAt(AVariableName)
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문의 변수를 해제"
    Public Sub DeleteVariable(ByVal AIndex As Integer)
        Try
            _Command.Parameters.RemoveAt(AIndex)
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문의 모든 변수를 해제"
    Public Sub DeleteVariables()
        Try
            _Command.Parameters.Clear()
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문의 변수를 선언"
    Public Sub DeclareVariable(ByVal AVariableName As String)
        Try
            ' The parameter is declared as Decimal with no value, and SetVariable fills it in
            ' before Execute. DeclareAndSet lets the type follow the value instead.
            Dim lvParameter As New MySqlParameter(AVariableName, MySqlDbType.Decimal)
            _Command.Parameters.Add(lvParameter)
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문의 변수에 값을 대입"
    Public Sub SetVariable(ByVal AVariableName As String, ByVal AValue As Object)
        Try
            ' The lookup is by name, so the parameter must first be declared with DeclareVariable
            ' or DeclareAndSet; a failed lookup ends up as EMySQLQueryException.
            _Command.Parameters(AVariableName).Value = AValue
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub

    Public Sub SetVariable(ByVal AIndex As Integer, ByVal AValue As Object)
        Try
            _Command.Parameters(AIndex).Value = AValue
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문의 변수를 선언하고 값을 지정"
    Public Sub DeclareAndSet(ByVal AVariableName As String, ByVal AValue As Object)
        Try
            ' AddWithValue lets the driver infer the type from AValue. Clear removes these
            ' parameters together with the SQL text.
            _Command.Parameters.AddWithValue(AVariableName, AValue)
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SQL문"
    Public ReadOnly Property SQL() As Text.StringBuilder
        Get
            Return _SQL
        End Get
    End Property

#Region "쿼리를 닫습니다."
    Public Sub Close()
        Try
            ' The data set and adapter are disposed but not reset, so the DataSet property still
            ' returns the same object afterwards.
            If _DataSet IsNot Nothing Then
                _DataSet.Dispose()
            End If
            If _DataAdapter IsNot Nothing Then
                _DataAdapter.Dispose()
            End If
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "쿼리를 초기화 합니다."
    Public Sub Clear()
        Try
            ' Setting Length to 0 empties the buffer. Without Clear, text appended for the next
            ' statement would follow the previous one, and old parameters would stay bound.
            _SQL.Length = 0
            DeleteVariables()
            _Command.CommandText = String.Empty
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "DataSet을 반환"
    Public ReadOnly Property DataSet() As DataSet
        Get
            Return _DataSet
        End Get
    End Property
#End Region

#Region "SQL 문 실행후 DataSet에 들어있는 내용을 텍스트로 변환"
    Public Enum TColSeparator
        csComma
        csTab
    End Enum

    ''' <summary>
    ''' Default property: query(csComma) or query(csTab) returns the first result table as text. The
    ''' text is a header line of column captions followed by one line per row, each line ending in a
    ''' newline.
    ''' </summary>
    Default Public ReadOnly Property DataSetText(ByVal AColSeparator As TColSeparator) As String
        Get
            Dim lvRowString As New Text.StringBuilder
            Dim lvString As New Text.StringBuilder
            Dim lvColumnString As String
            ' Returns empty text when no SELECT has run yet.
            If _DataSet Is Nothing Then Return String.Empty
            Dim lvDataTable = _DataSet.Tables(0)
            Dim lvFieldCount As Integer = lvDataTable.Columns.Count
            Dim lvLastIndex As Integer = lvFieldCount - 1

            If lvDataTable Is Nothing Then
                Return String.Empty
            End If

            For i As Integer = 0 To lvFieldCount - 1
                lvColumnString = lvDataTable.Columns(i).Caption
                If AColSeparator = TColSeparator.csComma Then
                    ' Comma mode quotes a value that contains a quote, comma, CR or LF, or that
                    ' starts or ends with a space or tab. Inner quotes are doubled, so a"b becomes
                    ' "a""b" and x,y becomes "x,y".
                    If lvColumnString.IndexOf(""""c) > -1 OrElse lvColumnString.IndexOf(","c) > -1 _
                    OrElse lvColumnString.IndexOf(vbCr) > -1 OrElse lvColumnString.IndexOf(vbLf) > -1 _
                    OrElse lvColumnString.StartsWith(" ") OrElse lvColumnString.StartsWith(vbTab) _
                    OrElse lvColumnString.EndsWith(" ") OrElse lvColumnString.EndsWith(vbTab) Then
                        If lvColumnString.IndexOf(""""c) > -1 Then
                            lvColumnString = lvColumnString.Replace("""", """""")
                        End If
                        lvColumnString = """" & lvColumnString & """"
                    End If

                    lvRowString.Append(lvColumnString)
                    ' The separator follows every column but the last, so three columns give
                    ' a,b,c.
                    If lvLastIndex > i Then
                        lvRowString.Append(","c)
                    End If
                Else
                    ' Tab mode writes values as they are, with no quoting or escaping.
                    lvRowString.Append(lvColumnString)
                    If lvLastIndex > i Then
                        lvRowString.Append(vbTab)
                    End If
                End If
            Next

            lvString.Append(lvRowString.ToString)
            lvString.AppendLine()

            For Each lvRow As DataRow In lvDataTable.Rows
                ' The row buffer is reused, so it is emptied for each row.
                lvRowString.Length = 0
                Dim lvFieldString As String
                For i As Integer = 0 To lvFieldCount - 1
                    ' A DBNull value becomes empty text.
                    lvFieldString = lvRow(i).ToString
                    If AColSeparator = TColSeparator.csComma Then
                        If lvFieldString.IndexOf(""""c) > -1 OrElse lvFieldString.IndexOf(","c) > -1 _
                        OrElse lvFieldString.IndexOf(vbCr) > -1 OrElse lvFieldString.IndexOf(vbLf) > -1 _
                        OrElse lvFieldString.StartsWith(" ") OrElse lvFieldString.StartsWith(vbTab) _
                        OrElse lvFieldString.EndsWith(" ") OrElse lvFieldString.EndsWith(vbTab) Then
                            If lvFieldString.IndexOf(""""c) > -1 Then
                                lvFieldString = lvFieldString.Replace("""", """""")
                            End If
                            lvFieldString = """" & lvFieldString & """"
                        End If

                        lvRowString.Append(lvFieldString)
                        If lvLastIndex > i Then
                            lvRowString.Append(","c)
                        End If
                    Else
                        lvRowString.Append(lvFieldString)
                        If lvLastIndex > i Then
                            lvRowString.Append(vbTab)
                        End If
                    End If
                Next
                lvString.AppendLine(lvRowString.ToString)
            Next
            Return lvString.ToString
        End Get
    End Property
#End Region

#End Region

#Region "SQL을 실행할 커넥션을 지정"
    Public Property Session() As TMySession
        Get
            Return _Session
        End Get
        Set(ByVal value As TMySession)
            _Session = value
            ' The command takes the session's connection here; assigning Nothing throws at
            ' value.Connection.
            _Command.Connection = value.Connection
        End Set
    End Property
#End Region

#Region "SQL문을 실행"
    Public Sub Execute()
        Try
            _Command.CommandType = CommandType.Text
            ' Setting Connected opens the session on demand, so the caller need not connect first.
            If Not _Session.Connected Then
                _Session.Connected = True
            End If
            _AffectedRows = 0   '영향받은 레코드수 카운터 초기화
            ' SQLType parses the buffer again. For example, "  show tables" is trimmed and
            ' upper-cased to SHOW TABLES and takes the SELECT path.
            If SQLType = TSQLType.stSelect Then
                ExecuteSelect()
            ElseIf IsDML() Then
                ExecSQLWithTransaction()
            Else
                ExecSQL()
            End If
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' INSERT, UPDATE, DELETE and REPLACE count as data changes. CREATE, ALTER, DROP, TRUNCATE and
    ''' unrecognised text fall through to ExecSQL without a transaction.
    ''' </summary>
    Private ReadOnly Property IsDML() As Boolean
        Get
            Dim lvSQLType As TSQLType = SQLType
            Return (lvSQLType = TSQLType.stInsert OrElse lvSQLType = TSQLType.stUpdate _
                    OrElse lvSQLType = TSQLType.stDelete OrElse lvSQLType = TSQLType.stReplace)
        End Get
    End Property

    Private Sub ExecSQLWithTransaction()
        ' The transaction is started on the session's connection and attached to the command, so
        ' the statement runs inside it. On failure it is rolled back before the error is rethrown.
        Dim lvTransaction As MySqlTransaction = _Session.Connection.BeginTransaction
        Try
            _Command.CommandText = _SQL.ToString
            _Command.Transaction = lvTransaction
            _AffectedRows = _Command.ExecuteNonQuery
            lvTransaction.Commit()
        Catch ex As Exception
            lvTransaction.Rollback()
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub

    Private Sub ExecSQL()
        Try
            _Command.CommandText = _SQL.ToString
            _AffectedRows = _Command.ExecuteNonQuery
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "SELECT문을 실행"
    Private Sub ExecuteSelect()
        Try
            _Command.CommandText = SQL.ToString
            ' A new adapter and data set are created on every SELECT, so a DataSet reference taken
            ' earlier keeps the old result.
            _DataAdapter = New MySqlDataAdapter
            _DataAdapter.SelectCommand = _Command
            _DataSet = New DataSet
            _DataAdapter.Fill(_DataSet)
            ' Only the first table is counted and browsed. Extra result sets from a
            ' multi-statement query are filled but the cursor never reaches them.
            _AffectedRows = _DataSet.Tables(0).Rows.Count
            ' Resetting the cursor makes Eof true at once for an empty result.
            _Index = 0
        Catch ex As Exception
            Throw New EMySQLQueryException(ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "레코드셋의 끝을 만났는지 알려줌"
    Public ReadOnly Property Eof() As Boolean
        Get
            ' With 3 rows, Eof is False for _Index 0 to 2 and True after the third MoveNext sets
            ' it to 3. It reads _DataSet directly, so a SELECT-type Execute must have run first.
            Return _Index >= _DataSet.Tables(0).Rows.Count
        End Get
    End Property
#End Region

#Region "레코드셋의 다음 레코드로 이동"
    Public Sub MoveNext()
        ' There is no bound check: moving past the end is allowed, but the Field accessors then
        ' throw because Rows(_Index) is out of range.
        _Index += 1
    End Sub
#End Region

#Region "현재 레코드의 필드값을 구해옴"
    Public ReadOnly Property FieldAsDecimal(ByVal AFieldName As String) As Decimal
        Get
            ' The value passes through its string form and VB's implicit conversion to Decimal, so
            ' a DBNull value, which becomes empty text, throws an InvalidCastException.
            Return _DataSet.Tables(0).Rows(_Index).Item(AFieldName).ToString
        End Get
    End Property

    Public ReadOnly Property FieldAsDecimal(ByVal AFieldIndex As Integer) As Decimal
        Get
            Return _DataSet.Tables(0).Rows(_Index).Item(AFieldIndex).ToString
        End Get
    End Property

    Public ReadOnly Property FieldAsString(ByVal AFieldName As String) As String
        Get
            ' DBNull comes back as empty text, so a NULL and an empty string cannot be told apart
            ' here.
            Return _DataSet.Tables(0).Rows(_Index).Item(AFieldName).ToString
        End Get
    End Property

    Public ReadOnly Property FieldAsString(ByVal AFieldIndex As Integer) As String
        Get
            Return _DataSet.Tables(0).Rows(_Index).Item(AFieldIndex).ToString
        End Get
    End Property

    Public ReadOnly Property FieldAsDateTime(ByVal AFieldName As String) As DateTime
        Get
            Try
                ' Parsing uses the current culture. Any failure, including a NULL, unparsable text
                ' or a cursor past the end, returns DateTime.MinValue.
                Return DateTime.Parse(_DataSet.Tables(0).Rows(_Index).Item(AFieldName).ToString)
            Catch ex As Exception
                Return DateTime.MinValue
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldAsDateTime(ByVal AFieldIndex As Integer) As DateTime
        Get
            Try
                Return DateTime.Parse(_DataSet.Tables(0).Rows(_Index).Item(AFieldIndex).ToString)
            Catch ex As Exception
                Return DateTime.MinValue
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldAsInteger(ByVal AFieldName As String) As Integer
        Get
            Try
                ' Text such as 42 converts to 42. A NULL, non-numeric text, a value beyond Integer
                ' range or a cursor past the end all return 0.
                Return CType(_DataSet.Tables(0).Rows(_Index).Item(AFieldName).ToString, Integer)
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldAsInteger(ByVal AFieldIndex As Integer) As Integer
        Get
            Try
                Return CType(_DataSet.Tables(0).Rows(_Index).Item(AFieldIndex).ToString, Integer)
            Catch
                Return 0
            End Try
        End Get
    End Property
#End Region

#Region "SQL문장의 타입"
    ''' <summary>
    ''' stEtc covers every statement whose first keyword is not listed; Execute runs those as a
    ''' non-query.
    ''' </summary>
    Public Enum TSQLType
        stSelect = 1
        stInsert = 2
        stUpdate = 3
        stDelete = 4
        stReplace = 5
        stCreate = 6
        stAlter = 7
        stDrop = 8
        stTruncate = 9
        stEtc = 10
    End Enum
#End Region

#Region "SQL문장 문자열로부터 SQL문장의 타입을 조사"
    Public Function GetSQLType(ASQL As String) As TSQLType
        ' Only the leading keyword matters: the text is trimmed and upper-cased. Each Length check
        ' keeps Substring from throwing on short input such as DO 1.
        Dim lvPlainSQL = ASQL.Trim.ToUpper

        If lvPlainSQL.Length >= 8 AndAlso lvPlainSQL.Substring(0, 8).Equals("TRUNCATE") Then
            Return TSQLType.stTruncate
        ElseIf lvPlainSQL.Length >= 7 AndAlso lvPlainSQL.Substring(0, 7).Equals("REPLACE") Then
            Return TSQLType.stReplace
        ElseIf lvPlainSQL.Length >= 7 AndAlso lvPlainSQL.Substring(0, 7).Equals("EXPLAIN") Then
            Return TSQLType.stSelect
        ElseIf lvPlainSQL.Length >= 6 AndAlso lvPlainSQL.Substring(0, 6).Equals("SELECT") Then
            Return TSQLType.stSelect
        ElseIf lvPlainSQL.Length >= 6 AndAlso lvPlainSQL.Substring(0, 6).Equals("INSERT") Then
            Return TSQLType.stInsert
        ElseIf lvPlainSQL.Length >= 6 AndAlso lvPlainSQL.Substring(0, 6).Equals("UPDATE") Then
            Return TSQLType.stUpdate
        ElseIf lvPlainSQL.Length >= 6 AndAlso lvPlainSQL.Substring(0, 6).Equals("DELETE") Then
            Return TSQLType.stDelete
        ElseIf lvPlainSQL.Length >= 6 AndAlso lvPlainSQL.Substring(0, 6).Equals("CREATE") Then
            Return TSQLType.stCreate
        ElseIf lvPlainSQL.Length >= 5 AndAlso lvPlainSQL.Substring(0, 5).Equals("ALTER") Then
            Return TSQLType.stAlter
        ElseIf lvPlainSQL.Length >= 4 AndAlso lvPlainSQL.Substring(0, 4).Equals("SHOW") Then
            Return TSQLType.stSelect
        ElseIf lvPlainSQL.Length >= 4 AndAlso lvPlainSQL.Substring(0, 4).Equals("DROP") Then
            Return TSQLType.stDrop
        Else
            Return TSQLType.stEtc
        End If
    End Function
#End Region

#Region "SQL문장의 타입"
    Public ReadOnly Property SQLType() As TSQLType
        Get
            ' The type is parsed afresh on each read; Execute reads it twice, once directly and
            ' once through IsDML.
            Return GetSQLType(_SQL.ToString)
        End Get
    End Property
#End Region

#Region "SQL문장의 실행결과 영향을 받은 레코드수"
    Public ReadOnly Property AffectedRows() As Integer
        Get
            Return _AffectedRows
        End Get
    End Property
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 중복 호출을 검색하려면

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag turns repeated Dispose calls into no-ops. The session and its connection are
        ' not disposed here.
        If Not Me.disposedValue Then
            If _DataSet IsNot Nothing Then
                _DataSet.Dispose()
            End If
            If _DataAdapter IsNot Nothing Then
                _DataAdapter.Dispose()
            End If
            _Command.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic에서 삭제 가능한 패턴을 올바르게 구현하기 위해 추가된 코드입니다.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 이 코드를 변경하지 마십시오. 위의 Dispose(disposing As Boolean)에 정리 코드를 입력하십시오.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
