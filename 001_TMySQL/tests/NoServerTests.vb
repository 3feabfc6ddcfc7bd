Imports System.IO
Imports Xunit

Public Class NoServerTests
    <Fact>
    Public Sub ColumnTypesGiveTheCategoryOfATypeNameAndAttributesTheFourKeywords()
        ' Type names are looked up case-sensitively: "VARCHAR" maps to dtString, but the lowercase
        ' "varchar" does not match that entry and comes back as dtNumeric.
        Dim lvTypes As New TMyColumnTypes()
        Assert.Equal(TMyColumnType.TColumnType.dtString, lvTypes.DataType("VARCHAR"))
        Assert.Equal(TMyColumnType.TColumnType.dtDateTime, lvTypes.DataType("TIMESTAMP"))
        Assert.Equal(TMyColumnType.TColumnType.dtSpatial, lvTypes.DataType("POINT"))
        Assert.Equal(TMyColumnType.TColumnType.dtNumeric, lvTypes.DataType("varchar"))
        Dim lvAttributes As New TMyAttributes()
        ' The attribute list holds exactly these four keywords, in this order, read through the
        ' indexer from 0 to Count - 1.
        Assert.Equal({"BINARY", "UNSIGNED", "UNSIGNED ZEROFILL", "ON UPDATE CURRENT_TIMESTAMP"},
                     Enumerable.Range(0, lvAttributes.Count).Select(Function(i) lvAttributes(i).ExtraName))
    End Sub

    <Fact>
    Public Sub GetSQLTypeClassifiesByTheLeadingKeyword()
        ' GetSQLType skips leading spaces and ignores case, so "  select 1" and "Show tables" are
        ' both recognised.
        Dim lvQuery As New TMyQuery()
        Assert.Equal(TMyQuery.TSQLType.stSelect, lvQuery.GetSQLType("  select 1"))
        Assert.Equal(TMyQuery.TSQLType.stSelect, lvQuery.GetSQLType("Show tables"))
        ' SHOW and EXPLAIN count as stSelect because they return rows.
        Assert.Equal(TMyQuery.TSQLType.stSelect, lvQuery.GetSQLType("explain select 1"))
        Assert.Equal(TMyQuery.TSQLType.stReplace, lvQuery.GetSQLType("replace into t values(1)"))
        Assert.Equal(TMyQuery.TSQLType.stTruncate, lvQuery.GetSQLType("truncate t"))
        Assert.Equal(TMyQuery.TSQLType.stDrop, lvQuery.GetSQLType("drop table t"))
        ' Only a bare leading keyword counts: a parenthesised select and the fragment "sel" both
        ' fall through to stEtc.
        Assert.Equal(TMyQuery.TSQLType.stEtc, lvQuery.GetSQLType("(select 1)"))
        Assert.Equal(TMyQuery.TSQLType.stEtc, lvQuery.GetSQLType("sel"))
    End Sub

    <Fact>
    Public Sub ConnectListSavesEncryptedLoginsAndMovesAndDeletesThem()
        ' Deleting the list file first means the test starts from an empty list.
        File.Delete(New TMyConnectList().ListFile)
        Dim lvList As New TMyConnectList()
        lvList.AddItem("ann", "secret-1", "shop", "db1")
        lvList.AddItem("bob", "secret-2", "crm", "db2")
        ' Adding the same login a second time does not add an entry, so after the reload Count is
        ' 2 and not 3.
        lvList.AddItem("ann", "secret-1", "shop", "db1")
        lvList.Save()
        ' The saved file must not contain any password in plain text, and the decrypted working
        ' copy must be gone once Save returns.
        Assert.DoesNotContain("secret", File.ReadAllText(lvList.ListFile))
        Assert.False(File.Exists(lvList.DecriptedListFile))
        lvList = New TMyConnectList()
        Assert.Equal(2, lvList.Count)
        Assert.Equal("Data Source=db2;database=crm;User Id=bob;Password=secret-2;Port=3306", lvList(1).ConnectionString)
        ' Up, Down and DeleteItem write the file themselves, which is why a freshly constructed
        ' list already shows each move.
        lvList.Up(1)
        Assert.Equal("bob", New TMyConnectList().Items(0).UserName)
        lvList.Down(0)
        Assert.Equal("bob", New TMyConnectList().Items(1).UserName)
        lvList.DeleteItem(0)
        lvList = New TMyConnectList()
        Assert.Equal(1, lvList.Count)
        Assert.Equal("bob", lvList(0).UserName)
        File.WriteAllText(lvList.ListFile, "not encrypted")
        ' A list file that is not encrypted makes the constructor throw CryptographicException,
        ' and no decrypted copy is left behind.
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() New TMyConnectList())
        Assert.False(File.Exists(lvList.DecriptedListFile))
        File.Delete(lvList.ListFile)
    End Sub
End Class
