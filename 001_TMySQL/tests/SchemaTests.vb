Imports System.IO
Imports System.Threading
Imports Xunit

<Collection("server")>
Public Class SchemaTests
    ''' <summary>
    ''' Single throws unless exactly one schema has the name, so the helper also checks that schema
    ''' names are unique.
    ''' </summary>
    Private Shared Function Database(ASession As TMySession, Optional AName As String = ServerFixture.SCHEMA) As TMyDatabase
        Dim lvList As New TMyDatabaseList(ASession)
        Return Enumerable.Range(0, lvList.Count).Select(Function(i) lvList(i)).Single(Function(d) d.DatabaseName = AName)
    End Function

    ''' <summary>
    ''' Refresh runs first so the names reflect the server's current objects and not a stale list.
    ''' </summary>
    Private Shared Function Names(AObjects As TCustomMyObjects) As String()
        AObjects.Refresh()
        Return Enumerable.Range(0, AObjects.Count).Select(Function(i) AObjects(i).ObjectName).ToArray
    End Function

    Private Shared Function Find(Of T)(AObjects As TCustomMyObjects, AName As String) As T
        ' The element is cast through Object so that the conversion to the generic type T
        ' compiles.
        Return CType(CObj(AObjects(Array.IndexOf(Names(AObjects), AName))), T)
    End Function

    Private Shared Function ColumnNames(AColumns As TMyTableColumns) As String()
        Return Enumerable.Range(0, AColumns.Count).Select(Function(i) AColumns(i).ColumnName).ToArray
    End Function

    ''' <summary>
    ''' SaveData's file and CopyData's clipboard both hold the last result as tab-separated text.
    ''' </summary>
    Private Shared Sub AssertSavedAndCopied(AObject As IHasColumns)
        ' The expected text is the tab-separated form of the last result, produced before SaveData
        ' and CopyData run.
        Dim lvText = AObject.Query(TMyQuery.TColSeparator.csTab)
        Dim lvFile = Path.GetTempFileName()
        AObject.SaveData(lvFile)
        Assert.Equal(lvText, File.ReadAllText(lvFile))
        File.Delete(lvFile)
        Dim lvClipboard As String = Nothing
        ' Windows Forms clipboard calls need an STA thread, so the copy and the read-back run on
        ' their own thread.
        Dim lvThread As New Thread(Sub()
                                       AObject.CopyData()
                                       lvClipboard = Windows.Forms.Clipboard.GetText()
                                   End Sub)
        lvThread.SetApartmentState(ApartmentState.STA)
        lvThread.Start()
        ' Join waits for the thread, so lvClipboard holds the clipboard text before the assertion
        ' reads it.
        lvThread.Join()
        Assert.Equal(lvText, lvClipboard)
    End Sub

    <Fact>
    Public Sub DatabaseListGivesSchemasThatListTheirObjects()
        Dim lvSession = ServerFixture.NewSession()
        Dim lvDatabase = Database(lvSession)
        ' These counts follow the objects ServerFixture creates: two tables, one view, one
        ' function, one procedure, one trigger and one event.
        Assert.Equal({"fruit", "notes"}, Names(lvDatabase.Tables))
        Assert.Equal({"cheap"}, Names(lvDatabase.Views))
        ' A user schema has no system views; information_schema does, and COLLATIONS is one of
        ' them.
        Assert.Empty(Names(lvDatabase.SystemViews))
        Assert.Equal({"addup"}, Names(lvDatabase.Functions))
        Assert.Equal({"twice"}, Names(lvDatabase.Procedures))
        Assert.Equal({"fruit_bi"}, Names(lvDatabase.Triggers))
        Assert.Equal({"nightly"}, Names(lvDatabase.Events))
        Assert.Contains("COLLATIONS", Names(Database(lvSession, "information_schema").SystemViews))
    End Sub

    <Fact>
    Public Sub TableGivesColumnsTriggersDefinitionAndPagedData()
        Dim lvTable = Find(Of TMyTable)(Database(ServerFixture.NewSession()).Tables, "fruit")
        lvTable.RefreshAll()
        ' RefreshAll fills columns, triggers, definition and data in one call, so the members
        ' below can be read without separate refreshes.
        Assert.Equal({"id", "name", "price", "changed"}, ColumnNames(lvTable.Columns))
        Assert.True(lvTable.Columns(0).AutoIncrement)
        Assert.True(lvTable.Columns(1).IsString)
        Assert.Equal("20", lvTable.Columns(1).DataLength)
        ' The fixture declares price as decimal(6,2) unsigned; the attribute comes back lowercase,
        ' and TMyColumnTypes.DataLength gives its precision and scale as "6,2".
        Assert.Equal("unsigned", lvTable.Columns(2).Attribute)
        Assert.Equal("6,2", New TMyColumnTypes().DataLength(lvTable.Columns(2)))
        Assert.Equal("fruit_bi", lvTable.Triggers(0).TriggerName)
        Assert.Equal("BASE TABLE", lvTable.TableType)
        Assert.StartsWith("CREATE TABLE `fruit`", lvTable.Source)
        Assert.Equal(3, lvTable.GetRowCount())
        ' Conditions starts with "and", so it is joined onto a filter the table already builds.
        ' Rows are apple 1.5 (lowercased by the trigger), banana 0.25 and cherry 4: price > 1
        ' leaves apple and cherry, and Offset 1 skips apple, leaving cherry.
        lvTable.Conditions = "and price > 1"
        lvTable.Limit = 10
        lvTable.Offset = 1
        lvTable.RefreshData()
        Assert.Equal({"cherry"}, ServerFixture.Values(lvTable.DataTable, "name"))
        ' With no condition, Offset 1 skips apple, which leaves banana and cherry.
        lvTable.Conditions = String.Empty
        lvTable.RefreshData()
        Assert.Equal({"banana", "cherry"}, ServerFixture.Values(lvTable.DataTable, "name"))
        AssertSavedAndCopied(lvTable)
        ' With PrefixLength 2 the cardinality set has three rows whose count values are c0, c1 and
        ' c2; with 0 it has only c0.
        lvTable.PrefixLength = 2
        Assert.Equal({"c0", "c1", "c2"}, ServerFixture.Values(lvTable.GetCardinarySet("name"), "count"))
        lvTable.PrefixLength = 0
        Assert.Equal({"c0"}, ServerFixture.Values(lvTable.GetCardinarySet("name"), "count"))
    End Sub

    <Fact>
    Public Sub TableRefreshDefinitionReadsTheChangedCommentAndDropColumnRemovesAColumn()
        Dim lvSession = ServerFixture.NewSession()
        ' MyISAM is chosen so that MaxDataLength reports a size beyond the Integer range, which
        ' the assertion below relies on.
        ServerFixture.Run(lvSession, "create table scratch(a int, b int) engine=MyISAM")
        Try
            Dim lvTable = Find(Of TMyTable)(Database(lvSession).Tables, "scratch")
            ServerFixture.Run(lvSession, "alter table scratch comment = ?p0", "fruit")
            ' RefreshDefinition rereads the table's definition, so the comment that the ALTER set
            ' after the object was found becomes visible.
            lvTable.RefreshDefinition()
            Assert.Equal("fruit", lvTable.TableComment)
            ' The value exceeds Integer.MaxValue, so the property must be held in a wider type
            ' than Integer.
            Assert.True(lvTable.MaxDataLength > Integer.MaxValue)
            lvTable.DropColumn("b")
            ' DropColumn does not update Columns by itself; RefreshColumn reloads them.
            lvTable.RefreshColumn()
            Assert.Equal({"a"}, ColumnNames(lvTable.Columns))
        Finally
            ' The table is dropped even if an assertion fails, because other tests expect the
            ' schema to hold only fruit and notes.
            ServerFixture.Run(lvSession, "drop table scratch")
        End Try
    End Sub

    <Fact>
    Public Sub ViewGivesColumnsDefinitionAndFilteredData()
        Dim lvView = Find(Of TMyView)(Database(ServerFixture.NewSession()).Views, "cheap")
        lvView.RefreshAll()
        Assert.Equal({"name", "price"}, ColumnNames(lvView.Columns))
        Assert.Contains("< 2", lvView.Source)
        ' The view keeps rows with price < 2, which are apple (1.5) and banana (0.25); the
        ' condition price > 1 below then leaves only apple.
        Assert.Equal(2, lvView.GetRowCount())
        lvView.Conditions = "and price > 1"
        lvView.Limit = 10
        lvView.RefreshData()
        Assert.Equal({"apple"}, ServerFixture.Values(lvView.DataTable, "name"))
        AssertSavedAndCopied(lvView)
        Assert.Equal({"c0"}, ServerFixture.Values(lvView.GetCardinarySet("name"), "count"))
    End Sub

    <Fact>
    Public Sub SystemViewGivesColumnsDefinitionAndFilteredData()
        Dim lvView = Find(Of TMySystemView)(Database(ServerFixture.NewSession(), "information_schema").SystemViews, "CHARACTER_SETS")
        lvView.RefreshAll()
        Assert.Equal("CHARACTER_SET_NAME", lvView.Columns(0).ColumnName)
        Assert.Contains("CHARACTER_SET_NAME", lvView.Source)
        ' Column names of the system view, such as maxlen, can be used in Conditions just as with
        ' tables; Limit 1 caps the result at one row.
        lvView.Conditions = "and maxlen > 3"
        lvView.Limit = 1
        lvView.RefreshData()
        Assert.Equal(1, lvView.DataTable.Rows.Count)
        AssertSavedAndCopied(lvView)
        Assert.Equal({"c0"}, ServerFixture.Values(lvView.GetCardinarySet("maxlen"), "count"))
    End Sub

    <Fact>
    Public Sub RoutinesExecuteWithInOutAndInOutArgumentsAndGiveTheirSource()
        Dim lvDatabase = Database(ServerFixture.NewSession())
        Dim lvProcedure = Find(Of TMyProcedure)(lvDatabase.Procedures, "twice")
        Dim lvFunction = Find(Of TMyFunction)(lvDatabase.Functions, "addup")
        ' Arguments must be refreshed before they can be addressed by name.
        lvProcedure.Arguments.Refresh()
        lvFunction.Arguments.Refresh()
        lvProcedure.Arguments("a").Value = 5
        ' The procedure sets b = a * 2 and c = c + 1, so a = 5 and c = 10 give b = 10 and c = 11.
        ' The OUT and INOUT values are written back into Arguments after Execute.
        lvProcedure.Arguments("c").Value = 10
        lvProcedure.Execute()
        Assert.Equal(10, CInt(lvProcedure.Arguments("b").Value))
        Assert.Equal(11, CInt(lvProcedure.Arguments("c").Value))
        lvFunction.Arguments("a").Value = 2
        lvFunction.Arguments("b").Value = 40
        lvFunction.Execute()
        ' A function's result arrives in ReturnArg: addup(2, 40) gives 42.
        Assert.Equal(42, CInt(lvFunction.Arguments.ReturnArg.Value))
        Assert.Contains("FUNCTION `addup`", lvFunction.Source)
        Assert.Contains("PROCEDURE `twice`", lvProcedure.Source)
    End Sub

    <Fact>
    Public Sub TriggerAndEventGiveTheirCreateText()
        Dim lvDatabase = Database(ServerFixture.NewSession())
        Assert.Contains("fruit_bi before insert", Find(Of TMyTrigger)(lvDatabase.Triggers, "fruit_bi").Source)
        Assert.Contains("EVENT `nightly`", Find(Of TMyEvent)(lvDatabase.Events, "nightly").Source)
    End Sub

    <Fact>
    Public Sub UserListGivesAccountsWithTheirPrivileges()
        Dim lvUsers As New TMyUserList(ServerFixture.NewSession())
        lvUsers.Refresh()
        Dim lvUser = Enumerable.Range(0, lvUsers.Count).Select(Function(i) lvUsers(i)).Single(Function(u) u.UserName = ServerFixture.GRANTEE)
        lvUser.Refresh()
        Assert.Equal("localhost", lvUser.Host)
        ' The grantee has no global grants, so SelectPriv is False at global level. HasPassword is
        ' True because the account was created with a password.
        Assert.False(lvUser.GlobalPrivs.SelectPriv)
        Assert.True(lvUser.GlobalPrivs.HasPassword)
        ' The fixture grants select on the whole schema but not insert, so database-level
        ' InsertPriv stays False.
        Assert.True(lvUser.DatabasePrivs(ServerFixture.SCHEMA).SelectPriv)
        Assert.False(lvUser.DatabasePrivs(ServerFixture.SCHEMA).InsertPriv)
        Assert.Equal(1, lvUser.TablePrivs.Count)
        ' The single table grant on fruit holds insert and create view; CreatePriv is False
        ' because create view is not create.
        Assert.True(lvUser.TablePrivs.Items(0).InsertPriv AndAlso lvUser.TablePrivs.Items(0).TableName = "fruit")
        Assert.False(lvUser.TablePrivs.Items(0).CreatePriv)
        ' The column grant is update(name) and the routine grant is execute on addup, so each list
        ' has these as its first entry.
        Assert.Equal("name", lvUser.ColumnPrivs.Items(0).ColumnName)
        Assert.True(lvUser.ColumnPrivs.Items(0).UpdatePriv)
        Assert.Equal("addup", lvUser.ProcPrivs(0).RoutineName)
        Assert.True(lvUser.ProcPrivs(0).ExecutePriv)
    End Sub
End Class
