''' <summary>
''' Holds the metadata of one stored routine parameter, which TMyArguments.Refresh writes straight
''' into the Friend fields. Outside the assembly these values are read-only, and Value is the only
''' settable member, carrying a caller's object. ParameterMode reports an empty stored mode as
''' "RETURNS". That is the marker TMyArguments.ReturnArg searches for, so a function's return slot
''' can be told apart from ordinary parameters.
''' </summary>
Public Class TMyArgument
    Friend _ParameterName As String
    Friend _DataType As String
    Friend _ArgLength As Integer
    Friend _NumericScale As Integer
    Friend _ParameterMode As String
    Friend _Value As Object

    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            _Value = value
        End Set
    End Property

    Public ReadOnly Property ParameterName() As String
        Get
            Return _ParameterName
        End Get
    End Property

    Public ReadOnly Property DataType() As String
        Get
            Return _DataType
        End Get
    End Property

    Public ReadOnly Property ArgLength() As Integer
        Get
            Return _ArgLength
        End Get
    End Property

    Public ReadOnly Property NumericScale() As Integer
        Get
            Return _NumericScale
        End Get
    End Property

    Public ReadOnly Property ParameterMode() As String
        Get
            If _ParameterMode.Length = 0 Then
                Return "RETURNS"
            Else
                Return _ParameterMode
            End If
        End Get
    End Property
End Class
