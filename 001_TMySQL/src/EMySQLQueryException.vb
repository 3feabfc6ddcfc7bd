''' <summary>
''' Exception type with the three usual constructors, each passing message and inner exception to
''' Exception.
''' </summary>
Public Class EMySQLQueryException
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
