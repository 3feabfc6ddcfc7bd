' Builds SQL in a StringBuilder, binds named parameters on one SQLiteCommand and runs it on the
' inner connection of a TSQLiteConnection. Execute sends text that starts with SELECT through a
' data adapter into a DataSet, and sends everything else through ExecuteNonQuery. After a SELECT,
' rows are read from the first table with a cursor: check Eof, read FieldAs values for the current
' row, then call MoveNext. Provider errors are rewrapped as ESQLiteQueryException, and Clear
' resets the text and parameters for reuse.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SQLite

Public Class TSQLiteQuery
    Implements IDisposable

    Private _Conn As TSQLiteConnection
    Private _Cmd As SQLiteCommand = New SQLiteCommand
    Private _SQL As StringBuilder = New StringBuilder
    Private _Eof As Boolean
    Private _da As SQLiteDataAdapter
    Private _ds As DataSet
    ''' <summary>
    ''' Cursor into Tables(0).Rows of _ds; each SELECT resets it to 0 and only MoveNext advances it.
    ''' </summary>
    Private _Index As Integer
    Private disposedValue As Boolean = False

    Public ReadOnly Property Command() As SQLiteCommand
        Get
            Return _Cmd
        End Get
    End Property

    Public Sub DeleteVariable(ByVal AVariableName As String)
        Try
            _Cmd.Parameters.RemoveAt(AVariableName)
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public Sub DeleteVariable(ByVal AIndex As Integer)
        Try
            _Cmd.Parameters.RemoveAt(AIndex)
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public Sub DeleteVariables()
        Try
            _Cmd.Parameters.Clear()
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a parameter typed AnsiString with no value, so SetVariable must follow to give it one.
    ''' DeclareAndSet instead adds and sets in one step and lets the provider infer the type from
    ''' the value.
    ''' </summary>
    Public Sub DeclareVariable(ByVal AVariableName As String)
        Try
            Dim p As New SQLiteParameter(AVariableName, DbType.AnsiString)

            _Cmd.Parameters.Add(p)
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The name must match a parameter that is already declared; an unknown name fails and is
    ''' rewrapped.
    ''' </summary>
    Public Sub SetVariable(ByVal AVariableName As String, ByVal AValue As Object)
        Try
            _Cmd.Parameters(AVariableName).Value = AValue
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public Sub SetVariable(ByVal AIndex As Integer, ByVal AValue As Object)
        Try
            _Cmd.Parameters(AIndex).Value = AValue
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public Sub DeclareAndSet(ByVal AVariableName As String, ByVal AValue As Object)
        Try
            _Cmd.Parameters.AddWithValue(AVariableName, AValue)
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public ReadOnly Property SQL() As StringBuilder
        Get
            Return _SQL
        End Get
    End Property

    Public Sub Close()
        Try
            If (_ds IsNot Nothing) Then
                _ds.Dispose()
            End If

            If (_da IsNot Nothing) Then
                _da.Dispose()
            End If
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the SQL text, parameters and CommandText but keeps the connection and any DataSet
    ''' from the last SELECT, so the query can be refilled and run again.
    ''' </summary>
    Public Sub Clear()
        Try
            _SQL.Length = 0
            Me.DeleteVariables()
            _Cmd.CommandText = String.Empty
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public ReadOnly Property DataSet() As DataSet
        Get
            Return _ds
        End Get
    End Property

    Public Property Connection() As TSQLiteConnection
        Get
            Return _Conn
        End Get
        Set(ByVal Value As TSQLiteConnection)
            ' Value must not be Nothing. Its inner SQLiteConnection is bound to the command here,
            ' so the TSQLiteConnection must be opened through Connected before Execute.
            _Conn = Value
            _Cmd.Connection = Value.Connection
        End Set
    End Property

    Public Sub Execute()
        Try
            ' Classifies by the first six characters after trimming and upper-casing. "  select *
            ' from t" becomes SELECT and fills a DataSet, while text beginning with anything else,
            ' such as WITH, runs as a non-query and leaves no rows.
            If Left(SQL.ToString.Trim.ToUpper, 6) = "SELECT" Then
                ExecuteSelect()
            Else
                ExecSQL()
            End If
        Catch ex As Exception
            ' Errors from the private methods arrive already wrapped and are wrapped once more
            ' here, so the provider exception sits two levels down.
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Private Sub ExecSQL()
        Try
            _Cmd.CommandText = _SQL.ToString
            _Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Private Sub ExecuteSelect()
        Try
            _Cmd.CommandText = SQL.ToString
            ' Given to the constructor, the command stays owned by this query, so Close can dispose
            ' the adapter without disposing the command.
            _da = New SQLiteDataAdapter(_Cmd)
            _ds = New DataSet
            ' Fill runs the command and puts the result rows in the DataSet's first table, which
            ' Eof and the FieldAs members read.
            _da.Fill(_ds)
            _Index = 0
        Catch ex As Exception
            Throw New ESQLiteQueryException(ex.Message, ex)
        End Try
    End Sub

    Public ReadOnly Property Eof() As Boolean
        Get
            ' Before any SELECT, _ds is Nothing and this throws. With 3 rows, Eof becomes True
            ' once _Index reaches 3.
            Return (_Index >= _ds.Tables(0).Rows.Count)
        End Get
    End Property

    Public Sub MoveNext()
        _Index += 1
    End Sub

    ''' <summary>
    ''' Default property, so q("price") reads the current row as Decimal by parsing its string form
    ''' in the current culture; a NULL field gives an empty string, and CDec raises.
    ''' </summary>
    Default Public ReadOnly Property FieldAsDecimal(ByVal AFieldName As String) As Decimal
        Get
            Return CDec(_ds.Tables(0).Rows(_Index)(AFieldName).ToString)
        End Get
    End Property

    Default Public ReadOnly Property FieldAsDecimal(ByVal AFieldIndex As Integer) As Decimal
        Get
            Return CDec(_ds.Tables(0).Rows(_Index)(AFieldIndex).ToString)
        End Get
    End Property

    Public ReadOnly Property FieldAsString(ByVal AFieldName As String) As String
        Get
            Return _ds.Tables(0).Rows(_Index)(AFieldName).ToString
        End Get
    End Property

    Public ReadOnly Property FieldAsString(ByVal AFieldIndex As Integer) As String
        Get
            Return _ds.Tables(0).Rows(_Index)(AFieldIndex).ToString
        End Get
    End Property

    ''' <summary>
    ''' A value that does not parse returns Nothing, which is Date.MinValue, instead of raising.
    ''' </summary>
    Public ReadOnly Property FieldAsDateTime(ByVal AFieldName As String) As Date
        Get
            Try
                Return Date.Parse(_ds.Tables(0).Rows(_Index)(AFieldName).ToString)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldAsDateTime(ByVal AFieldIndex As Integer) As Date
        Get
            Try
                Return Date.Parse(_ds.Tables(0).Rows(_Index)(AFieldIndex).ToString)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Any failure, including NULL or non-numeric text, returns 0, so a real 0 looks the same as a
    ''' bad value; text such as 12.7 rounds to 13.
    ''' </summary>
    Public ReadOnly Property FieldAsInteger(ByVal AFieldName As String) As Integer
        Get
            Try
                Return CInt(_ds.Tables(0).Rows(_Index)(AFieldName).ToString)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldAsInteger(ByVal AFieldIndex As Integer) As Integer
        Get
            Try
                Return CInt(_ds.Tables(0).Rows(_Index)(AFieldIndex).ToString)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

#Region " IDisposable Support "
    'Standard cleaning up
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Releases the DataSet, adapter and command once; the TSQLiteConnection is not disposed
        ' and stays with whoever set Connection.
        If Not Me.disposedValue Then
            If (_ds IsNot Nothing) Then
                _ds.Dispose()
            End If

            If (_da IsNot Nothing) Then
                _da.Dispose()
            End If

            _Cmd.Dispose()
        End If

        Me.disposedValue = True
    End Sub

    'Standard dispose procedure
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
