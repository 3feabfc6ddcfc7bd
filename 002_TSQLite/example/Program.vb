''' <summary>
''' Opens (creates) the database file named first, inserts each further word with its length inside
''' one transaction, and prints the table back. Arguments: file word...
''' </summary>
Module Program
    Function Main(AArguments As String()) As Integer
        ' Fewer than two arguments means there is no word to insert; the program prints the usage
        ' line and exits with code 2.
        If AArguments.Length < 2 Then
            Console.Error.WriteLine("usage: TSQLite.Example.exe file word...")
            Return 2
        End If
        Dim lvConnection As New TSQLiteConnection With {.FileName = AArguments(0)}
        ' The file is opened here and stays open until the end of Main.
        lvConnection.Connected = True
        Dim lvQuery As New TSQLiteQuery With {.Connection = lvConnection}
        lvQuery.SQL.Append("create table if not exists words(word text, letters integer)")
        lvQuery.Execute()
        ' All the inserts share one transaction and become visible together when Commit runs.
        lvConnection.BeginTransaction()
        For Each lvWord In AArguments.Skip(1)
            ' The SQL is built by appending, so Clear must run first; otherwise each insert would
            ' be added to the text of the previous statement.
            lvQuery.Clear()
            lvQuery.SQL.Append("insert into words(word, letters) values(@word, @letters)")
            lvQuery.DeclareAndSet("@word", lvWord)
            lvQuery.DeclareAndSet("@letters", lvWord.Length)
            lvQuery.Execute()
        Next
        lvConnection.Commit()
        lvQuery.Clear()
        ' Rows are sorted by length and then by word: the arguments "pear fig" print "fig 3"
        ' before "pear 4".
        lvQuery.SQL.Append("select word, letters from words order by letters, word")
        lvQuery.Execute()
        While Not lvQuery.Eof
            Console.WriteLine(lvQuery.FieldAsString("word") & " " & lvQuery.FieldAsInteger("letters").ToString)
            lvQuery.MoveNext()
        End While
        lvConnection.Connected = False
        Return 0
    End Function
End Module
