Imports System.IO
Imports Xunit

Public Class TSQLiteTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own empty folder with a
    ''' unique GUID name.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "tsqlite-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder and every database file in it are deleted after each test.
        Directory.Delete(_Folder, True)
    End Sub

    Private Function Open(AName As String, Optional APassword As String = "") As TSQLiteConnection
        Dim lvConnection As New TSQLiteConnection With {.FileName = Path.Combine(_Folder, AName), .Password = APassword}
        lvConnection.Connected = True
        Return lvConnection
    End Function

    Private Function Run(AConnection As TSQLiteConnection, ASQL As String, ParamArray AValues() As Object) As TSQLiteQuery
        Dim lvQuery As New TSQLiteQuery With {.Connection = AConnection}
        lvQuery.SQL.Append(ASQL)
        For i As Integer = 0 To AValues.Length - 1
            ' The values bind to @p0, @p1, ... by position.
            lvQuery.DeclareAndSet("@p" & i.ToString, AValues(i))
        Next
        lvQuery.Execute()
        Return lvQuery
    End Function

    Private Function CountRows(AConnection As TSQLiteConnection) As Integer
        Return Run(AConnection, "select count(*) as n from fruit").FieldAsInteger("n")
    End Function

    <Fact>
    Public Sub ConnectionOpensAndClosesADatabaseFile()
        Dim lvConnection = Open("a.db")
        Assert.True(lvConnection.Connected)
        lvConnection.Connected = False
        Assert.False(lvConnection.Connected)
        Assert.True(File.Exists(Path.Combine(_Folder, "a.db")))
    End Sub

    <Fact>
    Public Sub ConnectionStringWritesOnlyOptionsThatDifferFromTheirDefaults()
        Dim lvConnection As New TSQLiteConnection With {.FileName = "a.db", .CacheSize = 4000, .Editable = False}
        ' Only options that differ from their defaults are written, with Version=3 always present.
        ' Editable = False becomes Read Only=True.
        Assert.Equal("Data Source=a.db;Version=3;Cache Size=4000;Read Only=True", lvConnection.ConnectionString)
        lvConnection = New TSQLiteConnection With {.FileName = "b.db", .Password = "x", .Enlist = False, .PageSize = TSQLiteConnection.TSQLitePageSize.Size4096}
        ' Enlist = False is written as "Enlist=N".
        Assert.Equal("Data Source=b.db;Version=3;Page Size=4096;Password=x;Enlist=N", lvConnection.ConnectionString)
    End Sub

    <Fact>
    Public Sub FailureToOpenRaisesConnectionException()
        Dim lvConnection As New TSQLiteConnection With {.FileName = Path.Combine(_Folder, "missing.db"), .FailIfMissing = True}
        ' With FailIfMissing set, opening a missing file raises ESQLiteConnectionException and
        ' does not create the file.
        Assert.Throws(Of ESQLiteConnectionException)(Sub() lvConnection.Connected = True)
        Assert.False(File.Exists(Path.Combine(_Folder, "missing.db")))
    End Sub

    <Fact>
    Public Sub QueryReadsRowsInsertedWithParameters()
        Dim lvConnection = Open("q.db")
        Run(lvConnection, "create table fruit(name text, count integer, price numeric)")
        Run(lvConnection, "insert into fruit values(@p0, @p1, @p2)", "apple", 3, 1.25D)
        Run(lvConnection, "insert into fruit values(@p0, @p1, @p2)", "pear", Nothing, 2.5D)
        ' The statement still counts as a row-returning query despite its leading spaces and
        ' uppercase keyword.
        Dim lvQuery = Run(lvConnection, "  SELECT name, count, price from fruit order by name")
        Assert.False(lvQuery.Eof)
        Assert.Equal("apple", lvQuery.FieldAsString("name"))
        Assert.Equal(3, lvQuery.FieldAsInteger("count"))
        ' The indexer, by name or by position, returns the numeric price as a Decimal.
        Assert.Equal(1.25D, lvQuery("price"))
        lvQuery.MoveNext()
        Assert.Equal("pear", lvQuery.FieldAsString(0))
        ' The pear row's NULL count reads as 0.
        Assert.Equal(0, lvQuery.FieldAsInteger("count"))
        Assert.Equal(2.5D, lvQuery(2))
        lvQuery.MoveNext()
        Assert.True(lvQuery.Eof)
        ' After Close, Execute runs the same SQL again from the first row.
        lvQuery.Close()
        lvQuery.Execute()
        Assert.Equal("apple", lvQuery.FieldAsString("name"))
    End Sub

    <Fact>
    Public Sub NonQueryKeepsThePreviousResultAndBadStatementRaisesQueryException()
        Dim lvConnection = Open("n.db")
        Dim lvQuery = Run(lvConnection, "select 7 as n")
        lvQuery.Clear()
        lvQuery.SQL.Append("create table t(x)")
        ' A statement that returns no rows leaves the previous result in place, so n still reads
        ' 7.
        lvQuery.Execute()
        Assert.Equal(7, lvQuery.FieldAsInteger("n"))
        lvQuery.Clear()
        lvQuery.SQL.Append("select * from nowhere")
        Assert.Throws(Of ESQLiteQueryException)(Sub() lvQuery.Execute())
    End Sub

    <Fact>
    Public Sub RollbackDropsAndCommitKeepsTheTransactionsRows()
        Dim lvConnection = Open("t.db")
        Run(lvConnection, "create table fruit(name text)")
        lvConnection.BeginTransaction()
        Run(lvConnection, "insert into fruit values(@p0)", "apple")
        lvConnection.Rollback()
        Assert.Equal(0, CountRows(lvConnection))
        lvConnection.BeginTransaction()
        Run(lvConnection, "insert into fruit values(@p0)", "pear")
        lvConnection.Commit()
        lvConnection.Connected = False
        ' Reopening the file shows that the committed row was written to disk.
        lvConnection.Connected = True
        Assert.Equal(1, CountRows(lvConnection))
    End Sub

    <Fact>
    Public Sub ChangePasswordReKeysTheEncryptedDatabase()
        Dim lvConnection = Open("e.db", "first")
        Run(lvConnection, "create table fruit(name text)")
        Run(lvConnection, "insert into fruit values(@p0)", "apple")
        lvConnection.Password = "second"
        lvConnection.ChangePassword()
        lvConnection.Connected = False
        ' After the rekey, the first 15 bytes of the file no longer spell the plain SQLite header.
        Assert.NotEqual("SQLite format 3", Text.Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(_Folder, "e.db")), 0, 15))
        Dim lvSecond = Open("e.db", "second")
        Assert.Equal(1, CountRows(lvSecond))
        ' The old password can no longer read the table; the exception type is not fixed, so any
        ' exception is accepted.
        Assert.ThrowsAny(Of Exception)(Function() CountRows(Open("e.db", "first")))
        lvSecond.Connected = False
        ' ChangePassword rekeys the open file to whatever Password holds at the time of the call,
        ' and can be repeated.
        lvSecond.Password = "third"
        lvSecond.ChangePassword()
        Assert.Equal(1, CountRows(Open("e.db", "third")))
    End Sub
End Class
