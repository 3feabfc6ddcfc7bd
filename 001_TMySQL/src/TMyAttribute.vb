''' <summary>
''' Holds a single attribute keyword string that is set once in the constructor and then only read.
''' </summary>
Public Class TMyAttribute

#Region "Constructors"
    Public Sub New(ByVal AExtraName As String)
        MyBase.New()
        _ExtraName = AExtraName
    End Sub
#End Region

#Region "Private variables"
    Private _ExtraName As String
#End Region

#Region "Public properties"
    Public ReadOnly Property ExtraName() As String
        Get
            Return _ExtraName
        End Get
    End Property
#End Region

End Class
