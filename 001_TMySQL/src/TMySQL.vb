' Offers four SHOW statements (session and global status and variables), each paired with a
' display label. It runs the one chosen by SelectedIndex, optionally filtered with a LIKE pattern,
' and exposes the first result table. Set SelectedIndex and Condition, call Refresh, then read
' DataTable.
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types


Public Class TMyServerInfoListItem
    ''' <summary>
    ''' Friend fields let Init fill each pair, while code outside the assembly only reads them.
    ''' </summary>
    Friend _DisplayItem As String
    Friend _SQL As String

    Public ReadOnly Property DisplayItem As String
        Get
            Return _DisplayItem
        End Get
    End Property

    Public ReadOnly Property SQL As String
        Get
            Return _SQL
        End Get
    End Property
End Class

Public Class TMyServerInfo
    Private _MyQuery As New TMyQuery
    Private _SQLList As New List(Of TMyServerInfoListItem)
    ''' <summary>
    ''' Picks the _SQLList entry that Refresh runs; Init sets it to 0.
    ''' </summary>
    Private _SelectedIndex As Integer
    ''' <summary>
    ''' Starts empty, so Refresh adds no filter until a caller sets one.
    ''' </summary>
    Private _Condition As String = String.Empty

    Public Sub New(ByVal AConnection As TMySession)
        _MyQuery.Session = AConnection
        Init()
    End Sub

    Public Property Condition As String
        Get
            Return _Condition
        End Get
        Set(value As String)
            _Condition = value
        End Set
    End Property

    Public ReadOnly Property DisplayItemCount As Integer
        Get
            Return _SQLList.Count
        End Get
    End Property

    ''' <summary>
    ''' No range check here; an index outside 0 to DisplayItemCount - 1 fails in Refresh, where
    ''' _SQLList is indexed.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            _SelectedIndex = value
        End Set
    End Property

    Public Sub Refresh()
        _MyQuery.Close()
        _MyQuery.Clear()
        _MyQuery.SQL.AppendLine(_SQLList(_SelectedIndex).SQL)
        ' Condition "buffer" on entry 1 gives SHOW GLOBAL STATUS followed by like ?condition, with
        ' ?condition set to %buffer%, so names containing the text anywhere match.
        If _Condition.Length > 0 Then
            _MyQuery.SQL.AppendLine("like ?condition")
            _MyQuery.DeclareAndSet("condition", "%" & _Condition & "%")
        End If
        _MyQuery.Execute()
    End Sub

    ''' <summary>
    ''' First table of the last executed query; read it after Refresh.
    ''' </summary>
    Public ReadOnly Property DataTable As DataTable
        Get
            Return _MyQuery.DataSet.Tables(0)
        End Get
    End Property

    Default Public ReadOnly Property SQLItem(ByVal Index As Integer) As String
        Get
            Return _SQLList(Index).SQL
        End Get
    End Property

    Public ReadOnly Property DisplayItem(ByVal Index As Integer) As String
        Get
            Return _SQLList(Index).DisplayItem
        End Get
    End Property

    ''' <summary>
    ''' Entry order fixes the indexes: 0 session status, 1 global status, 2 session variables, 3
    ''' global variables.
    ''' </summary>
    Private Sub Init()
        _SelectedIndex = 0
        _SQLList.Clear()
        Dim lvItem As New TMyServerInfoListItem
        lvItem._DisplayItem = "SESSION STATUS"
        lvItem._SQL = "SHOW SESSION STATUS"
        _SQLList.Add(lvItem)
        lvItem = New TMyServerInfoListItem
        lvItem._DisplayItem = "GLOBAL STATUS"
        lvItem._SQL = "SHOW GLOBAL STATUS"
        _SQLList.Add(lvItem)
        lvItem = New TMyServerInfoListItem
        lvItem._DisplayItem = "SESSION VARIABLES"
        lvItem._SQL = "SHOW SESSION VARIABLES"
        _SQLList.Add(lvItem)
        lvItem = New TMyServerInfoListItem
        lvItem._DisplayItem = "GLOBAL VARIABLES"
        lvItem._SQL = "SHOW GLOBAL VARIABLES"
        _SQLList.Add(lvItem)
    End Sub
End Class
