''' <summary>
''' Runs "show engine innodb status" through a query bound to the given session and splits the
''' returned status text into lines. It then sorts those lines into eight section lists, one per
''' report heading. Refresh must be called first: it rebuilds the raw lines, then calls SetResult,
''' which clears and refills every section. A section starts at a line equal to its heading, also
''' taking the line above it, and ends at the second all-dash line after the heading. Each read-only
''' property joins one list back into text.
''' </summary>
Public Class TMyInnoDBStatus
    ''' <summary>
    ''' Reused on every refresh; its session is set once by the constructor.
    ''' </summary>
    Private _MyQuery As New TMyQuery
    ''' <summary>
    ''' The status text as separate lines; SetResult copies lines from here into the eight section
    ''' lists below.
    ''' </summary>
    Private _RawResult As New List(Of String)
    Private _BackGroundThread As New List(Of String)
    Private _Semaphores As New List(Of String)
    Private _Transactions As New List(Of String)
    Private _FileIO As New List(Of String)
    Private _InsertBufferAndAdaptiveHashIndex As New List(Of String)
    Private _Log As New List(Of String)
    Private _BufferPoolAndMemory As New List(Of String)
    Private _RowOperations As New List(Of String)

    Public Sub New(ByVal AConnection As TMySession)
        _MyQuery.Session = AConnection
    End Sub

    ''' <summary>
    ''' Raw lines are cleared before the query runs, so a query with no row leaves every section
    ''' empty rather than stale.
    ''' </summary>
    Public Sub Refresh()
        _RawResult.Clear()
        _MyQuery.Clear()
        _MyQuery.SQL.AppendLine("show engine innodb status")
        _MyQuery.Execute()
        ' Only the status column of the first row is read; with no row, _RawResult stays empty.
        If Not _MyQuery.Eof Then
            Dim lvRecord = _MyQuery.FieldAsString("status")
            ' Splits on line feed only, so empty report lines remain as empty entries.
            Dim lvRecords = lvRecord.Split(vbLf)
            For Each lvItem In lvRecords
                _RawResult.Add(lvItem)
            Next
        End If
        _MyQuery.Close()
        ' Sections are derived only once all raw lines are stored, because SetResult reads each
        ' line together with the one before it.
        SetResult()
    End Sub

    ''' <summary>
    ''' Scan position of one section: rsNotIn before its heading, rsIn1 from the heading line, rsIn2
    ''' after the next dash line, rsOut after the one after that.
    ''' </summary>
    Private Enum TRowStatus
        rsNotIn
        rsIn1
        rsIn2
        rsOut
    End Enum

    ''' <summary>
    ''' Moves an open section one step toward closed; rsNotIn and rsOut are left as they are, so
    ''' dash lines never open a section and a closed one reopens only at its heading.
    ''' </summary>
    Private Sub Increment(ByRef ARowStatus As TRowStatus)
        If ARowStatus = TRowStatus.rsIn1 Then
            ARowStatus = TRowStatus.rsIn2
        ElseIf ARowStatus = TRowStatus.rsIn2 Then
            ARowStatus = TRowStatus.rsOut
        End If
    End Sub

    ''' <summary>
    ''' Walks the raw lines once, with one state per section. For "-----", "LOG", "-----", "Log
    ''' sequence number 1", "-----", "BUFFER POOL AND MEMORY": at "LOG" the log opens, taking the
    ''' dashes above and the heading; the next dashes move it to rsIn2 and are kept; the body line
    ''' is kept; the third dash line moves it to rsOut before the add checks, so that line goes only
    ''' to the next section as its first line.
    ''' </summary>
    Private Sub SetResult()
        Dim lvBackGroundThread As TRowStatus = TRowStatus.rsNotIn
        Dim lvSemaphores As TRowStatus = TRowStatus.rsNotIn
        Dim lvTransactions As TRowStatus = TRowStatus.rsNotIn
        Dim lvFileIO As TRowStatus = TRowStatus.rsNotIn
        Dim lvInsertBufferAndAdaptiveHashIndex As TRowStatus = TRowStatus.rsNotIn
        Dim lvLog As TRowStatus = TRowStatus.rsNotIn
        Dim lvBufferPoolAndMemory As TRowStatus = TRowStatus.rsNotIn
        Dim lvRowOperations As TRowStatus = TRowStatus.rsNotIn

        ' Cleared once here and only appended to in the loop, so a heading that appears twice adds
        ' a second block to the same list.
        _BackGroundThread.Clear()
        _Semaphores.Clear()
        _Transactions.Clear()
        _FileIO.Clear()
        _InsertBufferAndAdaptiveHashIndex.Clear()
        _Log.Clear()
        _BufferPoolAndMemory.Clear()
        _RowOperations.Clear()

        ' Dash handling runs before the heading and add checks, so a closing dash line ends its
        ' section before copying and is not kept twice, as one section's tail and the next one's
        ' head.
        For i As Integer = 0 To _RawResult.Count - 1
            ' A line of three or more dashes and nothing else advances every open section. Body
            ' lines such as "---TRANSACTION ..." or "---BUFFER POOL 0" stay in their section.
            If _RawResult(i).Length >= 3 AndAlso _RawResult(i).Trim("-"c).Length = 0 Then
                Increment(lvBackGroundThread)
                Increment(lvSemaphores)
                Increment(lvTransactions)
                Increment(lvFileIO)
                Increment(lvInsertBufferAndAdaptiveHashIndex)
                Increment(lvLog)
                Increment(lvBufferPoolAndMemory)
                Increment(lvRowOperations)
            End If
            ' A heading must equal the whole line. It sets rsIn1 even on a closed section, and
            ' copies the line above it by reading index i - 1.
            If _RawResult(i) = "BACKGROUND THREAD" Then
                lvBackGroundThread = TRowStatus.rsIn1
                _BackGroundThread.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "SEMAPHORES" Then
                lvSemaphores = TRowStatus.rsIn1
                _Semaphores.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "TRANSACTIONS" Then
                lvTransactions = TRowStatus.rsIn1
                _Transactions.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "FILE I/O" Then
                lvFileIO = TRowStatus.rsIn1
                _FileIO.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "INSERT BUFFER AND ADAPTIVE HASH INDEX" Then
                lvInsertBufferAndAdaptiveHashIndex = TRowStatus.rsIn1
                _InsertBufferAndAdaptiveHashIndex.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "LOG" Then
                lvLog = TRowStatus.rsIn1
                _Log.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "BUFFER POOL AND MEMORY" Then
                lvBufferPoolAndMemory = TRowStatus.rsIn1
                _BufferPoolAndMemory.Add(_RawResult(i - 1))
            End If
            If _RawResult(i) = "ROW OPERATIONS" Then
                lvRowOperations = TRowStatus.rsIn1
                _RowOperations.Add(_RawResult(i - 1))
            End If
            ' Add checks come after the heading checks, so the heading line itself is kept. A line
            ' goes to every section that is open at that point.
            If lvBackGroundThread = TRowStatus.rsIn1 OrElse lvBackGroundThread = TRowStatus.rsIn2 Then
                _BackGroundThread.Add(_RawResult(i))
            End If
            If lvSemaphores = TRowStatus.rsIn1 OrElse lvSemaphores = TRowStatus.rsIn2 Then
                _Semaphores.Add(_RawResult(i))
            End If
            If lvTransactions = TRowStatus.rsIn1 OrElse lvTransactions = TRowStatus.rsIn2 Then
                _Transactions.Add(_RawResult(i))
            End If
            If lvFileIO = TRowStatus.rsIn1 OrElse lvFileIO = TRowStatus.rsIn2 Then
                _FileIO.Add(_RawResult(i))
            End If
            If lvInsertBufferAndAdaptiveHashIndex = TRowStatus.rsIn1 OrElse lvInsertBufferAndAdaptiveHashIndex = TRowStatus.rsIn2 Then
                _InsertBufferAndAdaptiveHashIndex.Add(_RawResult(i))
            End If
            If lvLog = TRowStatus.rsIn1 OrElse lvLog = TRowStatus.rsIn2 Then
                _Log.Add(_RawResult(i))
            End If
            If lvBufferPoolAndMemory = TRowStatus.rsIn1 OrElse lvBufferPoolAndMemory = TRowStatus.rsIn2 Then
                _BufferPoolAndMemory.Add(_RawResult(i))
            End If
            If lvRowOperations = TRowStatus.rsIn1 OrElse lvRowOperations = TRowStatus.rsIn2 Then
                _RowOperations.Add(_RawResult(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole report, ending each line with Environment.NewLine through AppendLine; it
    ''' stays empty until Refresh has run.
    ''' </summary>
    Public ReadOnly Property Result As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _RawResult.Count - 1
                lvStringBuilder.AppendLine(_RawResult(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Each section property joins its list the same way; an empty string means the heading was not
    ''' found in the last refresh.
    ''' </summary>
    Public ReadOnly Property BackGroundThread As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _BackGroundThread.Count - 1
                lvStringBuilder.AppendLine(_BackGroundThread(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property Semaphores As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _Semaphores.Count - 1
                lvStringBuilder.AppendLine(_Semaphores(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property Transactions As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _Transactions.Count - 1
                lvStringBuilder.AppendLine(_Transactions(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property FileIO As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _FileIO.Count - 1
                lvStringBuilder.AppendLine(_FileIO(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property InsertBufferAndAdaptiveHashIndex As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _InsertBufferAndAdaptiveHashIndex.Count - 1
                lvStringBuilder.AppendLine(_InsertBufferAndAdaptiveHashIndex(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property Log As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _Log.Count - 1
                lvStringBuilder.AppendLine(_Log(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    Public ReadOnly Property BufferPoolAndMemory As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _BufferPoolAndMemory.Count - 1
                lvStringBuilder.AppendLine(_BufferPoolAndMemory(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Lines after the second dash line following this heading are not part of this or any section.
    ''' </summary>
    Public ReadOnly Property RowOperations As String
        Get
            Dim lvStringBuilder As New Text.StringBuilder
            For i As Integer = 0 To _RowOperations.Count - 1
                lvStringBuilder.AppendLine(_RowOperations(i))
            Next
            Return lvStringBuilder.ToString
        End Get
    End Property
End Class
