''' <summary>
''' Fixed list of four column attribute keywords, in the order Init adds them.
''' </summary>
Public Class TMyAttributes
    Implements IDisposable

#Region "Private variables"
    Private _List As List(Of TMyAttribute)
#End Region

#Region "Constructor destructor"
    Public Sub New()
        MyBase.New()
        _List = New List(Of TMyAttribute)
        Init()
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Clearing first means a repeat call cannot add the keywords twice.
    ''' </summary>
    Private Sub Init()
        _List.Clear()
        _List.Add(New TMyAttribute("BINARY"))
        _List.Add(New TMyAttribute("UNSIGNED"))
        _List.Add(New TMyAttribute("UNSIGNED ZEROFILL"))
        _List.Add(New TMyAttribute("ON UPDATE CURRENT_TIMESTAMP"))
    End Sub
#End Region

#Region "Public methods"
    Public ReadOnly Property Count() As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Default Public ReadOnly Property Items(ByVal Index As Integer) As TMyAttribute
        Get
            Return _List.Item(Index)
        End Get
    End Property
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The list is dropped here, so Count and Items throw after Dispose.
        If Not Me.disposedValue Then
            _List.Clear()
            _List = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region "Dispose implementation"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
