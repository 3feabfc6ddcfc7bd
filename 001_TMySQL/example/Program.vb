''' <summary>
''' Lists the server's schemas, the tables of the chosen schema with their columns, and prints the
''' rows of a SELECT as CSV. Arguments: host user password database "select ...".
''' </summary>
Module Program
    Function Main(AArguments As String()) As Integer
        If AArguments.Length <> 5 Then
            Console.Error.WriteLine("usage: TMySQL.Example.exe host user password database ""select ...""")
            Return 2
        End If
        Dim lvSession As New TMySession With {.HostName = AArguments(0), .UserName = AArguments(1),
                                              .Password = AArguments(2), .DatabaseName = AArguments(3)}
        lvSession.Connected = True
        Dim lvDatabases As New TMyDatabaseList(lvSession)
        For i As Integer = 0 To lvDatabases.Count - 1
            Dim lvDatabase = lvDatabases(i)
            Console.WriteLine("schema " & lvDatabase.DatabaseName)
            ' Every schema name is printed, but only the schema named by the fourth argument has
            ' its tables and columns listed.
            If lvDatabase.DatabaseName <> lvSession.DatabaseName Then Continue For
            lvDatabase.Tables.Refresh()
            For j As Integer = 0 To lvDatabase.Tables.Count - 1
                Dim lvTable = CType(lvDatabase.Tables(j), TMyTable)
                lvTable.RefreshColumn()
                ' This Select is deferred and String.Join on the next line enumerates it. For
                ' example, columns id int and name varchar(20) produce "id int, name varchar(20)".
                Dim lvColumns = Enumerable.Range(0, lvTable.ColumnCount).Select(Function(k) lvTable.Columns(k).ColumnName & " " & lvTable.Columns(k).ColumnType)
                Console.WriteLine("  table " & lvTable.TableName & " (" & String.Join(", ", lvColumns) & ")")
            Next
        Next
        Dim lvQuery As New TMyQuery With {.Session = lvSession}
        ' The fifth argument is appended as the query text unchanged, so it must be a complete
        ' statement.
        lvQuery.SQL.Append(AArguments(4))
        lvQuery.Execute()
        Console.Write(lvQuery(TMyQuery.TColSeparator.csComma))
        lvSession.Connected = False
        Return 0
    End Function
End Module
