' Lists the schemas on a MySQL server and gives each one a set of child objects. TMyDatabaseList
' queries information_schema.SCHEMATA once, in its constructor, and creates one TMyDatabase per
' schema name in alphabetical order. Each TMyDatabase builds its seven children (TMyTables through
' TMyEvents) with itself as owner. Through Friend properties it passes them the list's single
' TMyQuery and session, so all of them share one query object and its current result set.
Imports MySql.Data.MySqlClient

''' <summary>
''' One schema. Its child objects are created eagerly in the constructor and kept for the life of
''' the instance.
''' </summary>
Public Class TMyDatabase
  Private _Owner As TMyDatabaseList
  Private _DatabaseName As String
  Private _Tables As TMyTables
  Private _Views As TMyViews
  Private _SystemViews As TMySystemViews
  Private _Procedures As TMyProcedures
  Private _Functions As TMyFunctions
  Private _Triggers As TMyTriggers
  Private _Events As TMyEvents

  Public Sub New(ByVal AOwner As TMyDatabaseList, ByVal ADatabaseName As String)
    MyBase.New()
    _Owner = AOwner
    _DatabaseName = ADatabaseName
    _Tables = New TMyTables(Me)
    _Views = New TMyViews(Me)
    _SystemViews = New TMySystemViews(Me)
    _Procedures = New TMyProcedures(Me)
    _Functions = New TMyFunctions(Me)
    _Triggers = New TMyTriggers(Me)
    _Events = New TMyEvents(Me)
  End Sub

  Public ReadOnly Property Events() As TMyEvents
    Get
      Return _Events
    End Get
  End Property


  Public ReadOnly Property Tables() As TMyTables
    Get
      Return _Tables
    End Get
  End Property

  Public ReadOnly Property SystemViews() As TMySystemViews
    Get
      Return _SystemViews
    End Get
  End Property

  Public ReadOnly Property Views() As TMyViews
    Get
      Return _Views
    End Get
  End Property

  Public ReadOnly Property Functions() As TMyFunctions
    Get
      Return _Functions
    End Get
  End Property

  Public ReadOnly Property Procedures() As TMyProcedures
    Get
      Return _Procedures
    End Get
  End Property

  Public ReadOnly Property Triggers() As TMyTriggers
    Get
      Return _Triggers
    End Get
  End Property

  '*********************************************************************************************
  '* Internal Properties for [TMySQL Suite]
  '*********************************************************************************************
  Friend ReadOnly Property MyQuery() As TMyQuery
    Get
      ' Delegates to the owning list, so every database and every child object reaches the same
      ' TMyQuery. Running a query through it replaces the result set and cursor that any other
      ' holder was reading.
      Return _Owner.MyQuery()
    End Get
  End Property

  Friend ReadOnly Property Connection() As TMySession
    Get
      Return _Owner.Connection()
    End Get
  End Property

  '*********************************************************************************************
  '* Propertie -> DatabaseName
  '*********************************************************************************************
  Public ReadOnly Property DatabaseName() As String
    Get
      Return _DatabaseName
    End Get
  End Property

End Class

''' <summary>
''' Indexable collection of TMyDatabase, built from the server's schema list when the instance is
''' constructed.
''' </summary>
Public Class TMyDatabaseList
  Implements IDisposable

  Private _Conn As TMySession
  ''' <summary>
  ''' Only Refresh fills this list, and Refresh runs once from the constructor, so the list does not
  ''' change afterwards.
  ''' </summary>
  Private _List As List(Of TMyDatabase) = New List(Of TMyDatabase)()
  Private _MyQuery As TMyQuery = New TMyQuery()
  Private disposedValue As Boolean = False

  Public ReadOnly Property HostName() As String
    Get
      Return _Conn.HostName()
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return _List.Count()
    End Get
  End Property

  Default Public ReadOnly Property Database(Index As Integer) As TMyDatabase
    Get
      Return _List(Index)
    End Get
  End Property

  Public Sub New(ByVal AConnection As TMySession)
    MyBase.New()
    _Conn = AConnection
    ' The query is bound to the session before Refresh, because Refresh executes through it.
    _MyQuery.Session = AConnection
    Refresh()
  End Sub

  Private Sub Refresh()
    ' Clear removes the SQL text and parameters left over from earlier use of the shared query.
    _MyQuery.Clear()
    _MyQuery.SQL.AppendLine("SELECT")
    _MyQuery.SQL.AppendLine(" SCHEMA_NAME")
    _MyQuery.SQL.AppendLine("FROM")
    _MyQuery.SQL.AppendLine(" information_schema.SCHEMATA")
    _MyQuery.SQL.AppendLine("ORDER BY")
    _MyQuery.SQL.AppendLine(" SCHEMA_NAME")
    _MyQuery.Execute()
    ' Execute reset the cursor to row 0, so the walk starts at the first schema; an empty result
    ' leaves _List empty.
    While Not _MyQuery.Eof()
      ' Passing Me lets each database reach _MyQuery and _Conn through the Friend properties.
      _List.Add(New TMyDatabase(Me, _MyQuery.FieldAsString("SCHEMA_NAME")))
      _MyQuery.MoveNext()
    End While
    ' Close releases the adapter and the data set, but the list entries keep only the names copied
    ' out of them.
    _MyQuery.Close()
  End Sub

  '*********************************************************************************************
  '* Internal Properties for [TMySQL Suite]
  '*********************************************************************************************
  Friend ReadOnly Property MyQuery() As TMyQuery
    Get
      Return _MyQuery
    End Get
  End Property

  Friend ReadOnly Property Connection() As TMySession
    Get
      Return _Conn
    End Get
  End Property

  ' The following code was added by Visual Basic to correctly 
  ' implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
