''' <summary>
''' Describes one server character set together with the collations that belong to it. Nothing here
''' talks to the server: code elsewhere in the assembly fills the Friend fields and adds
''' TMyCollation entries to the list. Dispose only sets its flag and releases nothing.
''' </summary>
Public Class TMyCharacterSet
    Implements IDisposable

    Friend _CharacterSetName As String
    Friend _DefaultCollateName As String
    Friend _Description As String
    Friend _Maxlen As Integer
    Friend _List As List(Of TMyCollation)

    Public Sub New()
        MyBase.New()
        _List = New List(Of TMyCollation)
    End Sub

    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made through it show up in CollationCount
    ''' and Items.
    ''' </summary>
    Public ReadOnly Property Collations() As List(Of TMyCollation)
        Get
            Return _List
        End Get
    End Property

    Public ReadOnly Property CollationCount() As Integer
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' The index is not checked here; outside 0 to CollationCount-1 the List(Of T) indexer throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal Index As Integer) As TMyCollation
        Get
            Return _List.Item(Index)
        End Get
    End Property

    Public ReadOnly Property CharacterSetName() As String
        Get
            Return _CharacterSetName
        End Get
    End Property

    Public ReadOnly Property DefaultCollateName() As String
        Get
            Return _DefaultCollateName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property Maxlen() As Integer
        Get
            Return _Maxlen
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
