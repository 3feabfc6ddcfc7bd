Imports Xunit

''' <summary>
''' Builds the fixture schema once on the server that the test command starts, and opens sessions
''' on it. Host, account and port come from the TMYSQL_* settings of the test command.
''' </summary>
Public Class ServerFixture
    Public Const SCHEMA As String = "tmysql_test"
    Public Const GRANTEE As String = "tmysql_grantee"

    ''' <summary>
    ''' An environment variable that is missing or empty yields ADefault.
    ''' </summary>
    Public Shared Function Setting(AName As String, ADefault As String) As String
        Dim lvValue = Environment.GetEnvironmentVariable(AName)
        Return If(String.IsNullOrEmpty(lvValue), ADefault, lvValue)
    End Function

    ''' <summary>
    ''' The session is already connected when it is returned.
    ''' </summary>
    Public Shared Function NewSession(Optional ADatabaseName As String = SCHEMA) As TMySession
        Dim lvSession As New TMySession With {
            .HostName = Setting("TMYSQL_HOST", "localhost"),
            .UserName = Setting("TMYSQL_USER", "tmysql"),
            .Password = Setting("TMYSQL_PASSWORD", "tmysql-pass"),
            .Port = CInt(Setting("TMYSQL_PORT", "3306")),
            .DatabaseName = ADatabaseName}
        lvSession.Connected = True
        Return lvSession
    End Function

    ''' <summary>
    ''' Runs one statement through TMyQuery; AValues bind to ?p0, ?p1, ... in order.
    ''' </summary>
    Public Shared Function Run(ASession As TMySession, ASQL As String, ParamArray AValues() As Object) As TMyQuery
        Dim lvQuery As New TMyQuery With {.Session = ASession}
        lvQuery.SQL.Append(ASQL)
        For i As Integer = 0 To AValues.Length - 1
            ' The parameters are named p0, p1, ... by position, so the statement text must use
            ' ?p0, ?p1, ... in the same order.
            lvQuery.DeclareAndSet("p" & i.ToString, AValues(i))
        Next
        lvQuery.Execute()
        Return lvQuery
    End Function

    ''' <summary>
    ''' Each cell is converted with ToString, so a DBNull cell becomes an empty string.
    ''' </summary>
    Public Shared Function Values(ATable As DataTable, AColumnName As String) As String()
        Return ATable.Rows.Cast(Of DataRow).Select(Function(r) r(AColumnName).ToString).ToArray
    End Function

    Public Sub New()
        ' The setup session names no default database, because the first statement drops the
        ' schema and the second creates it again.
        Dim lvSession = NewSession(String.Empty)
        For Each lvSQL In {
            "drop database if exists tmysql_test",
            "create database tmysql_test",
            "create table tmysql_test.fruit(id int auto_increment primary key, name varchar(20), price decimal(6,2) unsigned, changed timestamp default current_timestamp on update current_timestamp)",
            "create table tmysql_test.notes(id int auto_increment primary key, body varchar(200))",
            "create view tmysql_test.cheap as select name, price from tmysql_test.fruit where price < 2",
            "create trigger tmysql_test.fruit_bi before insert on tmysql_test.fruit for each row set new.name = lower(new.name)",
            "create function tmysql_test.addup(a int, b int) returns int deterministic return a + b",
            "create procedure tmysql_test.twice(in a int, out b int, inout c int) begin set b = a * 2; set c = c + 1; end",
            "create event tmysql_test.nightly on schedule every 1 day disable do delete from tmysql_test.notes",
            "drop user if exists 'tmysql_grantee'@'localhost'"}
            Run(lvSession, lvSQL)
        Next
        ' The trigger fruit_bi lowercases names on insert, so "Apple" is stored as "apple", as the
        ' view and table tests expect.
        Run(lvSession, "insert into tmysql_test.fruit(name, price) values(?p0, ?p1), (?p2, ?p3), (?p4, ?p5)", "Apple", 1.5D, "banana", 0.25D, "cherry", 4D)
        Run(lvSession, "create user 'tmysql_grantee'@'localhost' identified by ?p0", "grantee-pass")
        For Each lvSQL In {
            "grant select on tmysql_test.* to 'tmysql_grantee'@'localhost'",
            "grant insert, create view on tmysql_test.fruit to 'tmysql_grantee'@'localhost'",
            "grant update(name) on tmysql_test.fruit to 'tmysql_grantee'@'localhost'",
            "grant execute on function tmysql_test.addup to 'tmysql_grantee'@'localhost'"}
            Run(lvSession, lvSQL)
        Next
        ' MySQL stamps each grant with its time; MariaDB leaves 0000-00-00, which MySql.Data cannot
        ' read as a DateTime, so the stand-in server gets the time MySQL would have written.
        For Each lvTable In {"tables_priv", "columns_priv", "procs_priv"}
            Run(lvSession, "update mysql." & lvTable & " set Timestamp = ?p0 where User = ?p1", DateTime.Now, GRANTEE)
        Next
        ' The setup session is closed; each test opens its own session through NewSession.
        lvSession.Connected = False
    End Sub
End Class

''' <summary>
''' Through ICollectionFixture, xUnit builds one ServerFixture for all classes tagged
''' Collection("server") and does not run those tests in parallel with each other.
''' </summary>
<CollectionDefinition("server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
