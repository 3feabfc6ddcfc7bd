Imports Xunit

<Collection("server")>
Public Class ServerTests
    <Fact>
    Public Sub SessionOpensClosesAndRejectsAWrongPassword()
        Dim lvSession = ServerFixture.NewSession()
        Assert.True(lvSession.Connected)
        lvSession.Connected = False
        Assert.False(lvSession.Connected)
        lvSession.Password = "wrong"
        ' With the wrong password, setting Connected to True raises EMySQLSessionException instead
        ' of returning quietly.
        Assert.Throws(Of EMySQLSessionException)(Sub() lvSession.Connected = True)
        lvSession = ServerFixture.NewSession()
        ' Dispose closes an open session, so Connected reads False afterwards.
        lvSession.Dispose()
        Assert.False(lvSession.Connected)
    End Sub

    <Fact>
    Public Sub QueryCommitsChangesAndReadsThemBackThroughTheFieldReaders()
        Dim lvSession = ServerFixture.NewSession()
        ' AffectedRows counts the inserted rows here. The update appends "0" to "2.5", so the
        ' stored text becomes "2.50" and one row changes.
        Assert.Equal(2, ServerFixture.Run(lvSession, "insert into notes(body) values(?p0), (?p1)", "2.5", "2024-03-01").AffectedRows)
        Assert.Equal(1, ServerFixture.Run(lvSession, "update notes set body = concat(body, ?p0) where body = ?p1", "0", "2.5").AffectedRows)
        ' A second session reads the rows, which shows that the changes were committed. Sorting
        ' the text descending puts "2024-03-01" before "2.50", because '0' sorts after '.'.
        Dim lvQuery = ServerFixture.Run(ServerFixture.NewSession(), "select body, null as nothing from notes where body in (?p0, ?p1) order by body desc", "2.50", "2024-03-01")
        ' For a select, AffectedRows is the number of rows returned.
        Assert.Equal(2, lvQuery.AffectedRows)
        ' The field readers convert text: the first row's body parses as a DateTime, and NULL
        ' reads as 0 through FieldAsInteger.
        Assert.Equal(New DateTime(2024, 3, 1), lvQuery.FieldAsDateTime("body"))
        Assert.Equal(0, lvQuery.FieldAsInteger("nothing"))
        lvQuery.MoveNext()
        Assert.Equal(2.5D, lvQuery.FieldAsDecimal("body"))
        Assert.Equal("2.50", lvQuery.FieldAsString(0))
        ' NULL reads as DateTime.MinValue through FieldAsDateTime.
        Assert.Equal(DateTime.MinValue, lvQuery.FieldAsDateTime("nothing"))
        lvQuery.MoveNext()
        Assert.True(lvQuery.Eof)
    End Sub

    <Fact>
    Public Sub QueryRunsOtherStatementsAndTakesDeclaredParameters()
        Dim lvSession = ServerFixture.NewSession()
        ServerFixture.Run(lvSession, "set session wait_timeout = ?p0", 1234)
        ' The session setting made through a bound parameter is read back on the same session.
        Assert.Equal(1234, ServerFixture.Run(lvSession, "select @@session.wait_timeout as t").FieldAsInteger("t"))
        Assert.False(ServerFixture.Run(lvSession, "explain select * from fruit").Eof)
        Dim lvQuery As New TMyQuery With {.Session = lvSession}
        lvQuery.SQL.Append("select ?a + ?b as total")
        lvQuery.DeclareVariable("a")
        lvQuery.DeclareVariable("b")
        lvQuery.SetVariable("a", 40)
        ' SetVariable accepts either a name or a declaration index; index 1 is b, so the total is
        ' 40 + 2 = 42.
        lvQuery.SetVariable(1, 2)
        lvQuery.Execute()
        Assert.Equal(42, lvQuery.FieldAsInteger("total"))
        lvQuery.DeleteVariable("b")
        ' Once b has been deleted, ?b has no value and Execute raises EMySQLQueryException.
        Assert.Throws(Of EMySQLQueryException)(Sub() lvQuery.Execute())
        lvQuery.DeleteVariable(0)
        ' Once both declarations have been removed, setting or deleting "a" raises, because the
        ' name is no longer declared.
        Assert.Throws(Of EMySQLQueryException)(Sub() lvQuery.SetVariable("a", 1))
        Assert.Throws(Of EMySQLQueryException)(Sub() lvQuery.DeleteVariable("a"))
    End Sub

    <Fact>
    Public Sub BadStatementsRaiseQueryExceptions()
        Dim lvSession = ServerFixture.NewSession()
        ' Errors in syntax, on insert and on select all reach the caller as EMySQLQueryException.
        Assert.Throws(Of EMySQLQueryException)(Sub() ServerFixture.Run(lvSession, "selec 1"))
        Assert.Throws(Of EMySQLQueryException)(Sub() ServerFixture.Run(lvSession, "insert into nowhere values(1)"))
        Assert.Throws(Of EMySQLQueryException)(Sub() ServerFixture.Run(lvSession, "select * from nowhere"))
    End Sub

    <Fact>
    Public Sub DataSetTextGivesTheLastSelectAsCsvOrTabSeparatedText()
        Dim lvQuery = ServerFixture.Run(ServerFixture.NewSession(), "select ?p0 as `a,b`, ?p1 as plain, ?p2 as quoted, ?p3 as padded, ?p4 as broken",
                                        "x,y", "z", "say ""hi""", " pad", "l1" & vbLf & "l2")
        Dim lvNewLine = Environment.NewLine
        ' In comma mode, a field is quoted when it contains a comma, a quote (which is doubled), a
        ' leading space or a line feed; plain names stay bare. Every line, including the last,
        ' ends with Environment.NewLine.
        Assert.Equal("""a,b"",plain,quoted,padded,broken" & lvNewLine & """x,y"",z,""say """"hi"""""","" pad"",""l1" & vbLf & "l2""" & lvNewLine,
                     lvQuery(TMyQuery.TColSeparator.csComma))
        ' Tab mode writes every field raw, with no quoting.
        Assert.Equal("a,b" & vbTab & "plain" & vbTab & "quoted" & vbTab & "padded" & vbTab & "broken" & lvNewLine &
                     "x,y" & vbTab & "z" & vbTab & "say ""hi""" & vbTab & " pad" & vbTab & "l1" & vbLf & "l2" & lvNewLine,
                     lvQuery(TMyQuery.TColSeparator.csTab))
    End Sub

    <Fact>
    Public Sub ServerInfoRunsTheChosenListFilteredByCondition()
        ' Condition is a partial variable name, so "version_comm" matches only version_comment in
        ' the list chosen by SelectedIndex 2.
        Dim lvInfo As New TMyServerInfo(ServerFixture.NewSession()) With {.SelectedIndex = 2, .Condition = "version_comm"}
        lvInfo.Refresh()
        Assert.Equal({"version_comment"}, ServerFixture.Values(lvInfo.DataTable, "Variable_name"))
        ' SelectedIndex 1 chooses a list that contains Uptime; an empty Condition applies no
        ' filter.
        lvInfo.SelectedIndex = 1
        lvInfo.Condition = String.Empty
        lvInfo.Refresh()
        Assert.Contains("Uptime", ServerFixture.Values(lvInfo.DataTable, "Variable_name"))
    End Sub

    <Fact>
    Public Sub StatusGivesTheFourCounterGroups()
        Dim lvStatus As New TMyStatus(ServerFixture.NewSession())
        ' Each of the four tables must be non-empty and hold only variables with its own name
        ' prefix.
        lvStatus.FlushStatus()
        For Each lvGroup In {Tuple.Create(lvStatus.SelectStatus, "Select_"), Tuple.Create(lvStatus.HandlerStatus, "Handler_"),
                             Tuple.Create(lvStatus.SortStatus, "Sort_"), Tuple.Create(lvStatus.CreatedStatus, "Created_")}
            Assert.NotEmpty(ServerFixture.Values(lvGroup.Item1, "Variable_name"))
            Assert.All(ServerFixture.Values(lvGroup.Item1, "Variable_name"), Sub(n) Assert.StartsWith(lvGroup.Item2, n))
        Next
    End Sub

    <Fact>
    Public Sub ProcessListFiltersAndCanLeaveOutItsOwnConnection()
        Dim lvSession = ServerFixture.NewSession()
        Dim lvOwnID = ServerFixture.Run(lvSession, "select connection_id() as id").FieldAsInteger("id")
        ' False keeps the session's own connection in the list; User limits the list to this test
        ' account.
        Dim lvList As New TMyProcessList(lvSession, False) With {.User = ServerFixture.Setting("TMYSQL_USER", "tmysql")}
        lvList.Refresh()
        Assert.Contains(lvOwnID, Enumerable.Range(0, lvList.Count).Select(Function(i) lvList(i).Id))
        ' The typed items and DataTable describe the same rows, so their counts must agree.
        Assert.Equal(lvList.Count, lvList.DataTable.Rows.Count)
        ' A DB filter that matches no schema yields an empty list.
        lvList.DB = "no_such_schema"
        lvList.Refresh()
        Assert.Equal(0, lvList.Count)
        ' True leaves out the session's own connection. MyProcessID still reports its id, which
        ' the ID column is compared against as text.
        lvList = New TMyProcessList(lvSession, True)
        lvList.Refresh()
        Assert.Equal(lvOwnID, lvList.MyProcessID)
        Assert.NotEmpty(ServerFixture.Values(lvList.DataTable, "ID"))
        Assert.DoesNotContain(lvOwnID.ToString, ServerFixture.Values(lvList.DataTable, "ID"))
    End Sub

    <Fact>
    Public Sub ProfileListListsProfiledStatementsWithTheirDetail()
        Dim lvSession = ServerFixture.NewSession()
        ' Profiling is switched on before the statement runs and on the same session, so that
        ' statement is recorded.
        Dim lvProfiles As New TMyProfileList(lvSession) With {.Enabled = True}
        ServerFixture.Run(lvSession, "select 6 * 7")
        lvProfiles.Refresh()
        ' The profile is located by its SQL text, and its index is passed to GetDetail.
        Dim lvIndex = Enumerable.Range(0, lvProfiles.Count).Single(Function(i) lvProfiles(i).SQL.Contains("6 * 7"))
        Assert.NotEmpty(lvProfiles.GetDetail(lvIndex).Rows)
    End Sub

    <Fact>
    Public Sub InnoDBStatusSplitsTheReportIntoSections()
        Dim lvOther = ServerFixture.NewSession()
        ' A second session holds row locks in an open transaction, so the TRANSACTIONS section has
        ' a ---TRANSACTION entry. It is rolled back only after Refresh has read the report.
        ServerFixture.Run(lvOther, "start transaction")
        ServerFixture.Run(lvOther, "select * from fruit for update")
        Dim lvStatus As New TMyInnoDBStatus(ServerFixture.NewSession())
        lvStatus.Refresh()
        ServerFixture.Run(lvOther, "rollback")
        Assert.Contains("---TRANSACTION", lvStatus.Transactions)
        Dim lvSections = {lvStatus.BackGroundThread, lvStatus.Semaphores, lvStatus.Transactions, lvStatus.FileIO,
                          lvStatus.Log, lvStatus.BufferPoolAndMemory, lvStatus.RowOperations}
        Dim lvTitles = {"BACKGROUND THREAD", "SEMAPHORES", "TRANSACTIONS", "FILE I/O", "LOG", "BUFFER POOL AND MEMORY", "ROW OPERATIONS"}
        ' Each section starts with a dashed line followed by its own title, and contains exactly
        ' one title line, so no section runs into the next.
        For i As Integer = 0 To lvSections.Length - 1
            Dim lvLines = lvSections(i).Split({Environment.NewLine}, StringSplitOptions.None)
            Assert.StartsWith("---", lvLines(0))
            Assert.Equal(lvTitles(i), lvLines(1))
            Assert.Equal(1, lvLines.Count(Function(l) lvTitles.Contains(l)))
        Next
        ' Each section is a piece of the full report text held in Result.
        Assert.Contains(lvStatus.Log, lvStatus.Result)
    End Sub

    <Fact>
    Public Sub CharacterSetsAndCollationsCarryTheServersValues()
        Dim lvSession = ServerFixture.NewSession()
        Dim lvSets As New TMyCharacterSets(lvSession)
        ' The indexer returns the collations of a character set, or Nothing for an unknown set.
        Dim lvSwedish = lvSets("latin1").Single(Function(c) c.CollationName = "latin1_swedish_ci")
        Assert.True(lvSwedish.IsDefault AndAlso lvSwedish.IsCompiled AndAlso lvSwedish.ID = 8)
        Assert.Equal(1, lvSets("armscii8").Single(Function(c) c.CollationName = "armscii8_bin").SortLen)
        Assert.Null(lvSets("no_such_set"))
        Dim lvCollations As New TMyCollations(lvSession)
        Dim lvAll = Enumerable.Range(0, lvCollations.Count).Select(Function(i) lvCollations(i)).ToList
        Assert.Equal(1, lvAll.Single(Function(c) c.CollationName = "armscii8_bin").SortLen)
        Dim lvDefault = ServerFixture.Run(lvSession, "select @@global.collation_database as c").FieldAsString("c")
        ' The collation marked DefaultCollation is the one the server reports as
        ' @@global.collation_database.
        Assert.Equal(lvDefault, lvAll.Single(Function(c) c.DefaultCollation).CollationName)
        Assert.Equal("utf8mb4", lvCollations.GetCharacterSetName("utf8mb4_bin"))
        ' An unknown collation yields an empty string rather than an exception.
        Assert.Equal(String.Empty, lvCollations.GetCharacterSetName("no_such_collation"))
    End Sub
End Class
