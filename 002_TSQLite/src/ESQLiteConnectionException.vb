' Exception type for failures to open a TSQLite connection.
Imports System

Public Class ESQLiteConnectionException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Msg As String)
        MyBase.New(Msg)
    End Sub

End Class
