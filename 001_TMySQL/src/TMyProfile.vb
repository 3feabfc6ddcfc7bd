''' <summary>
''' One row of the session's SHOW PROFILES output: the query id, the statement text and the
''' duration. TMyProfileList.Refresh writes them through the Friend fields, and they are read-only
''' outside.
''' </summary>
Public Class TMyProfile
    Friend _ID As Integer
    Friend _SQL As String
    Friend _Duration As Decimal

    #Region "Public properties"
    Public ReadOnly Property SQL() As String
        Get
            Return _SQL
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property Duration() As Decimal
        Get
            Return _Duration
        End Get
    End Property
    #End Region
End Class
