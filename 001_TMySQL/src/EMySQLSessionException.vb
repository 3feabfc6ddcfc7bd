''' <summary>
''' Exception type offering the same three constructors, forwarding message and inner exception
''' straight to Exception.
''' </summary>
Public Class EMySQLSessionException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal ex As Exception)
        MyBase.New(Message, ex)
    End Sub
End Class
