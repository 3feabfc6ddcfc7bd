''' <summary>
''' TMyQuery helper to get status information
''' </summary>
''' <remarks></remarks>
Public Class TMyStatus
    Implements IDisposable
#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the TMyStatus.
    ''' </summary>
    ''' <param name="AConnection">MySession object</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AConnection As TMySession)
        ' The session is shared, not owned. Dispose releases only the query this object creates.
        _Query.Session = AConnection
    End Sub
#End Region
#Region "Properties"
    Private _Query As New TMyQuery
#End Region
    ''' <summary>
    ''' Resets the values of global status variables to their default values.
    ''' </summary>
    ''' <remarks>flush status</remarks>
    Public Sub FlushStatus()
        ' The one query object is reused, so it is cleared first to keep earlier SQL text out of
        ' this statement.
        _Query.Clear()
        _Query.SQL.Append("flush status")
        _Query.Execute()
    End Sub
    ''' <summary>
    ''' Returned session status table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property SelectStatus() As DataTable
        Get
            Return Status("Select")
        End Get
    End Property
    ReadOnly Property HandlerStatus() As DataTable
        Get
            Return Status("Handler")
        End Get
    End Property
    ReadOnly Property SortStatus() As DataTable
        Get
            Return Status("Sort")
        End Get
    End Property
    ReadOnly Property CreatedStatus() As DataTable
        Get
            Return Status("Created")
        End Get
    End Property
    ''' <summary>
    ''' Runs "show session status like '&lt;AType&gt;%'" as a prefix match. For example, "Select"
    ''' returns every counter whose name starts with Select, such as Select_scan.
    ''' </summary>
    Private ReadOnly Property Status(ByVal AType As String) As DataTable
        Get
            _Query.Clear()
            _Query.SQL.Append("show session status like '").Append(AType).Append("%'")
            _Query.Execute()
            Try
                ' A copy is returned so the table stays usable after the query is closed. The
                ' Finally block closes the query even if reading the table fails.
                Return _Query.DataSet.Tables(0).Copy
            Finally
                _Query.Close()
            End Try
        End Get
    End Property

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _Query.Close()
            _Query.Dispose()
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Do not change this code.  Put clean up code  in above.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
