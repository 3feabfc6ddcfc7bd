''' <summary>
''' Exception type for query failures; the third constructor keeps the original exception as the
''' inner exception.
''' </summary>
Public Class ESQLiteQueryException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Msg As String)
        MyBase.New(Msg)
    End Sub

    Public Sub New(ByVal Msg As String, ByVal ex As Exception)
        MyBase.New(Msg, ex)
    End Sub

End Class
