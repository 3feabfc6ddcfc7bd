' Loads MySQL character sets and collations from information_schema and the server's global
' variables into in-memory lists. It also keeps a fixed catalogue of column type names, grouped
' into numeric, date/time, string and spatial families. TMyCharacterSets and TMyCollations each
' pass the given session to a private TMyQuery and run every query from the constructor, so their
' data is a snapshot taken at construction time. Each query runs in the same order: Clear, build
' the SQL, Execute, walk the rows with Eof and MoveNext, then Close. Both loaders fill
' TMyCollation objects through its Friend fields, while TMyColumnTypes needs no session and builds
' its list in code.
Imports MySql.Data.MySqlClient

Public Class TMyCharacterSets
  Implements IDisposable

  ''' <summary>
  ''' One entry per distinct character_set_name, in query order. Each entry owns the collation list
  ''' that Init appends to.
  ''' </summary>
  Private _List As List(Of TMyCharacterSet) = New List(Of TMyCharacterSet)()
  ''' <summary>
  ''' Reused for the single query in Init, then closed and disposed in Dispose.
  ''' </summary>
  Private myQuery As TMyQuery = New TMyQuery()
  Private disposedValue As Boolean = False

  Public Sub New(ByVal AConnection As TMySession)
    MyBase.New()
    ' The session must be assigned before Init, because Init executes its query right away.
    myQuery.Session = AConnection
    Init()
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return _List.Count()
    End Get
  End Property
  ''' <summary>
  ''' Valid indexes run from 0 to Count - 1; outside that range the List indexer throws
  ''' ArgumentOutOfRangeException.
  ''' </summary>
  Public ReadOnly Property Items(Index As Integer) As TMyCharacterSet
    Get
      Return _List(Index)
    End Get
  End Property
  ''' <summary>
  ''' Searches linearly and returns the collation list of the first set whose name matches. It
  ''' returns Nothing when no set matches, so callers must check for Nothing before using the
  ''' result.
  ''' </summary>
  Default Public ReadOnly Property Collations(ACharacterSetName As String) As List(Of TMyCollation)
    Get
      Dim Index As Integer = 0
      For Index = 0 To _List.Count - 1
        If _List(Index).CharacterSetName = ACharacterSetName Then Return _List(Index).Collations()
      Next
      Return Nothing
    End Get
  End Property

  Private Sub Init()
    ' CharacterSet holds the set currently being filled across loop iterations, and Flag records
    ' whether that set has already been added to _List.
    Dim CharacterSet As TMyCharacterSet = Nothing
    Dim Collation As TMyCollation = Nothing
    Dim Flag As Boolean = False
    ' Clearing first means the list reflects only this query's rows.
    _List.Clear()
    myQuery.Clear()
    myQuery.SQL.AppendLine("select")
    myQuery.SQL.AppendLine(" s.character_set_name")
    myQuery.SQL.AppendLine(",s.default_collate_name")
    myQuery.SQL.AppendLine(",s.description")
    myQuery.SQL.AppendLine(",s.maxlen")
    myQuery.SQL.AppendLine(",a.collation_name")
    myQuery.SQL.AppendLine(",c.id")
    myQuery.SQL.AppendLine(",c.is_default")
    myQuery.SQL.AppendLine(",c.is_compiled")
    myQuery.SQL.AppendLine(",c.sortlen")
    myQuery.SQL.AppendLine("from")
    myQuery.SQL.AppendLine(" information_schema.character_sets s")
    ' The left outer joins keep a character set even when no collation row applies to it. A set
    ' with several collations comes back as several rows, one per collation.
    myQuery.SQL.AppendLine("left outer join information_schema.collation_character_set_applicability a on(s.character_set_name=a.character_set_name)")
    myQuery.SQL.AppendLine("left outer join information_schema.collations c on(a.collation_name=c.collation_name)")
    ' Sorting by set name keeps all rows of one set next to each other, which the grouping loop
    ' relies on. Without it, one set could be split into several entries.
    myQuery.SQL.AppendLine("order by")
    myQuery.SQL.AppendLine(" s.character_set_name")
    myQuery.Execute()
    While Not myQuery.Eof()
      ' A new set starts whenever the name differs from the previous row's name. For example, rows
      ' (latin1, latin1_bin), (latin1, latin1_swedish_ci), (utf8, utf8_bin) give two sets: the
      ' first has two collations and the second has one.
      If CharacterSet Is Nothing OrElse Not (CharacterSet.CharacterSetName.Equals(myQuery.FieldAsString("character_set_name"))) Then
        CharacterSet = New TMyCharacterSet()
        CharacterSet._CharacterSetName = myQuery.FieldAsString("character_set_name")
        CharacterSet._DefaultCollateName = myQuery.FieldAsString("default_collate_name")
        CharacterSet._Description = myQuery.FieldAsString("description")
        CharacterSet._Maxlen = myQuery.FieldAsInteger("maxlen")
        Flag = False
      End If
      ' Each row yields exactly one collation, which is attached to the current set.
      Collation = New TMyCollation()
      Collation._CollationName = myQuery.FieldAsString("collation_name")
      Collation._CharacterSetName = myQuery.FieldAsString("character_set_name")
      Collation._ID = myQuery.FieldAsInteger("id")
      ' The raw text is stored as is; TMyCollation.IsDefault and IsCompiled turn it into a Boolean
      ' by comparing it with "Yes".
      Collation._IsDefault = myQuery.FieldAsString("is_default")
      Collation._IsCompiled = myQuery.FieldAsString("is_compiled")
      Collation._Sortlen = myQuery.FieldAsInteger("sortlen")
      CharacterSet._List.Add(Collation)
      ' The set is added to _List only on its first row. Later rows reach the same object through
      ' CharacterSet and only append collations to it.
      If Not Flag Then
        _List.Add(CharacterSet)
        Flag = True
      End If
      myQuery.MoveNext()
    End While
    myQuery.Close()
  End Sub

  ' The following code was added by Visual Basic to correctly 
  ' implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The guard makes cleanup run only once. After disposal _List is Nothing, so Count, Items and
    ' Collations would throw NullReferenceException.
    If Not Me.disposedValue Then
      myQuery.Close()
      myQuery.Dispose()
      _List.Clear()
      _List = Nothing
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

''' <summary>
''' A read-only view of one collation row. Its values are set only through the Friend fields, by the
''' loaders in this assembly.
''' </summary>
Public Class TMyCollation
  Implements IDisposable

  ''' <summary>
  ''' The exact text that is_default and is_compiled are compared with. String.Equals compares
  ''' ordinally and is case-sensitive, so "YES" or "yes" reads as False.
  ''' </summary>
  Const YES_VALUE As String = "Yes"
  Friend _CollationName As String
  Friend _CharacterSetName As String
  Friend _ID As Integer
  Friend _IsDefault As String
  Friend _IsCompiled As String
  Friend _Sortlen As Integer
  ''' <summary>
  ''' Only TMyCollations sets this, by comparing the name with the server's collation_database.
  ''' Collations built by TMyCharacterSets keep the default False.
  ''' </summary>
  Friend _DefaultCollation As Boolean
  Private disposedValue As Boolean = False

  Public Sub New()
    MyBase.New()
  End Sub

  Public ReadOnly Property DefaultCollation() As Boolean
    Get
      Return _DefaultCollation
    End Get
  End Property

  Public ReadOnly Property CollationName() As String
    Get
      Return _CollationName
    End Get
  End Property

  Public ReadOnly Property CharacterSetName() As String
    Get
      Return _CharacterSetName
    End Get
  End Property

  Public ReadOnly Property ID() As Integer
    Get
      Return _ID
    End Get
  End Property

  Public ReadOnly Property IsDefault() As Boolean
    Get
      ' Example: a stored value of "Yes" gives True, while an empty string or "No" gives False.
      Return _IsDefault.Equals(YES_VALUE)
    End Get
  End Property

  Public ReadOnly Property IsCompiled() As Boolean
    Get
      Return _IsCompiled.Equals(YES_VALUE)
    End Get
  End Property

  Public ReadOnly Property SortLen() As Integer
    Get
      Return _Sortlen
    End Get
  End Property

  ' The following code was added by Visual Basic to correctly 
  ' implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Nothing is held that needs releasing, so only the flag changes.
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

Public Class TMyCollations
  Implements IDisposable

  ''' <summary>
  ''' Every collation from information_schema.collations, sorted by name.
  ''' </summary>
  Private _List As List(Of TMyCollation) = New List(Of TMyCollation)()
  Private myQuery As TMyQuery = New TMyQuery()
  ''' <summary>
  ''' Filled from the global variable character_set_database. It stays Nothing when the server
  ''' returns no row.
  ''' </summary>
  Private _DefaultCharSet As String
  ''' <summary>
  ''' Filled from the global variable collation_database. Init compares each collation name against
  ''' it to set DefaultCollation.
  ''' </summary>
  Private _DefaultCollation As String
  Private disposedValue As Boolean = False

  Public Sub New(ByVal AConnection As TMySession)
    MyBase.New()
    myQuery.Session = AConnection
    Init()
  End Sub

  ''' <summary>
  ''' Returns the character set of the first collation whose name matches exactly (case-sensitive).
  ''' It returns String.Empty when nothing matches.
  ''' </summary>
  Public Function GetCharacterSetName(ByVal ACollation As String) As String
    For Each Collation As TMyCollation In _List
      If Collation.CollationName.Equals(ACollation) Then
        Return (Collation.CharacterSetName)
      End If
    Next
    Return String.Empty
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      Return _List.Count
    End Get
  End Property

  ''' <summary>
  ''' This default property indexes by position in name order, not by name.
  ''' </summary>
  Default Public ReadOnly Property Items(Index As Integer) As TMyCollation
    Get
      Return _List(Index)
    End Get
  End Property

  Private Sub SetDefaultCharset()
    myQuery.Clear()
    myQuery.SQL.Append("show global variables like 'character_set_database'")
    myQuery.Execute()
    ' SHOW VARIABLES returns a Variable_name column and a Value column, and only the value is
    ' kept. When there is no row the field is left unchanged.
    If Not myQuery.Eof() Then _DefaultCharSet = myQuery.FieldAsString("value")
    myQuery.Close()
  End Sub

  Private Sub SetDefaultCollation()
    myQuery.Clear()
    myQuery.SQL.Append("show global variables like 'collation_database'")
    myQuery.Execute()
    If Not myQuery.Eof() Then _DefaultCollation = myQuery.FieldAsString("value")
    myQuery.Close()
  End Sub

  Private Sub Init()
    _List.Clear()
    ' Both defaults must be read before the loop below, because each row is compared with
    ' _DefaultCollation. If they were read after the loop, no collation would be marked as the
    ' default.
    SetDefaultCharset()
    SetDefaultCollation()
    myQuery.Clear()
    myQuery.SQL.AppendLine("select")
    myQuery.SQL.AppendLine(" COLLATION_NAME")
    myQuery.SQL.AppendLine(",CHARACTER_SET_NAME")
    myQuery.SQL.AppendLine(",ID")
    myQuery.SQL.AppendLine(",IS_DEFAULT")
    myQuery.SQL.AppendLine(",IS_COMPILED")
    myQuery.SQL.AppendLine(",SORTLEN")
    myQuery.SQL.AppendLine("from")
    myQuery.SQL.AppendLine(" information_schema.collations")
    myQuery.SQL.AppendLine("order by")
    myQuery.SQL.AppendLine(" COLLATION_NAME")
    myQuery.Execute()
    While Not myQuery.Eof()
      Dim Collation As TMyCollation = New TMyCollation()
      Collation._CollationName = myQuery.FieldAsString("collation_name")
      ' If collation_database was not found, _DefaultCollation is Nothing and Equals returns
      ' False, so no collation is flagged.
      Collation._DefaultCollation = Collation._CollationName.Equals(_DefaultCollation)
      Collation._CharacterSetName = myQuery.FieldAsString("character_set_name")
      Collation._ID = myQuery.FieldAsInteger("id")
      Collation._IsDefault = myQuery.FieldAsString("is_default")
      Collation._IsCompiled = myQuery.FieldAsString("is_compiled")
      Collation._Sortlen = myQuery.FieldAsInteger("sortlen")
      _List.Add(Collation)
      myQuery.MoveNext()
    End While
    myQuery.Close()
  End Sub

  ' The following code was added by Visual Basic to correctly 
  ' implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only the query is released. _List stays filled, so Count, Items and GetCharacterSetName
    ' still work after Dispose.
    If Not Me.disposedValue Then
      myQuery.Close()
      myQuery.Dispose()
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

''' <summary>
''' Pairs a type name with the family it belongs to. Both values are fixed once the object is
''' constructed.
''' </summary>
Public Class TMyColumnType

  Private _ColumnTypeName As String
  Private _ColumnType As TMyColumnType.TColumnType

  Public Sub New(ByVal AName As String, ByVal AType As TMyColumnType.TColumnType)
    _ColumnTypeName = AName
    _ColumnType = AType
  End Sub

  Public ReadOnly Property ColumnTypeName() As String
    Get
      Return _ColumnTypeName
    End Get
  End Property

  Public ReadOnly Property ColumnType() As TMyColumnType.TColumnType
    Get
      Return _ColumnType
    End Get
  End Property

  ''' <summary>
  ''' Type families. dtNumeric is also the value that DataType returns for names it does not know.
  ''' </summary>
  Public Enum TColumnType
    dtNumeric
    dtDateTime
    dtString
    dtSpatial
  End Enum

End Class

Public Class TMyColumnTypes
  Implements IDisposable

  ''' <summary>
  ''' Holds 39 entries in a fixed order: numeric (12), date/time (5), string (14), then spatial (8).
  ''' Items indexes follow this order, so Items(0) is TINYINT and Items(12) is DATE.
  ''' </summary>
  Private _List As List(Of TMyColumnType)
  Private disposedValue As Boolean

  Public Sub New()
    MyBase.New()
    _List = New List(Of TMyColumnType)()
    disposedValue = False
    ' Init the Lists
    InitNumeric()
    InitDateTime()
    InitString()
    InitSpatial()
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return _List.Count()
    End Get
  End Property
  ''' <summary>
  ''' Matches the name exactly and is case-sensitive, so only a bare upper-case name such as VARCHAR
  ''' finds dtString. Any unknown text, such as "varchar" or "VARCHAR(255)", falls through to
  ''' dtNumeric without an error.
  ''' </summary>
  Public ReadOnly Property DataType(ADataTypeName As String) As TMyColumnType.TColumnType
    Get
      Dim Index As Integer = 0
      For Index = 0 To _List.Count() - 1
        If _List(Index).ColumnTypeName.Equals(ADataTypeName) Then Return _List(Index).ColumnType()
      Next
      Return TMyColumnType.TColumnType.dtNumeric
    End Get
  End Property
  Public ReadOnly Property Items(Index As Integer) As TMyColumnType
    Get
      Return _List(Index)
    End Get
  End Property
  ' HELFER Funktionen
  Default Public ReadOnly Property DataLength(AColumn As TMyTableColumn) As String
    Get
      ' Returns the text after the first "(" up to the first ")" that follows it. For example,
      ' varchar(255) splits into "varchar" and "255)", and "255)" splits to "255"; decimal(10,2)
      ' unsigned gives "10,2". A type with no "(" (such as int), or with a "(" but no ")" after
      ' it, gives String.Empty.
      If AColumn.ColumnType().Contains("(") = True Then
        Dim HelpArray() As String = AColumn.ColumnType().Split("("c)
        Dim HelpString As String = HelpArray(1)
        If HelpString.Contains(")") = True Then
          Dim HelpArray2() As String = HelpString.Split(")"c)
          Return HelpArray2(0)
        End If
      End If
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' BOOLEAN, BIT and SERIAL are registered here, so DataType reports dtNumeric for them.
  ''' </summary>
  Private Sub InitNumeric()
    Dim NewColumnType As TMyColumnType = Nothing
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TINYINT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("SMALLINT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MEDIUMINT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("INT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("BIGINT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("DECIMAL", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("FLOAT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("DOUBLE", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("REAL", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("BIT", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("BOOLEAN", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("SERIAL", TMyColumnType.TColumnType.dtNumeric)
    _List.Add(NewColumnType)
  End Sub

  ''' <summary>
  ''' YEAR and TIME are classed with the date types, so DataType gives dtDateTime for them.
  ''' </summary>
  Private Sub InitDateTime()
    Dim NewColumnType As TMyColumnType = Nothing
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("DATE", TMyColumnType.TColumnType.dtDateTime)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("DATETIME", TMyColumnType.TColumnType.dtDateTime)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TIMESTAMP", TMyColumnType.TColumnType.dtDateTime)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TIME", TMyColumnType.TColumnType.dtDateTime)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("YEAR", TMyColumnType.TColumnType.dtDateTime)
    _List.Add(NewColumnType)
  End Sub

  ''' <summary>
  ''' The binary and BLOB types, as well as ENUM and SET, are classed as dtString, so DataType does
  ''' not tell them apart from text types.
  ''' </summary>
  Private Sub InitString()
    Dim NewColumnType As TMyColumnType = Nothing
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("CHAR", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("VARCHAR", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TINYTEXT", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TEXT", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MEDIUMTEXT", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("LONGTEXT", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("BINARY", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("VARBINARY", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("TINYBLOB", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MEDIUMBLOB", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("BLOB", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("LONGBLOB", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("ENUM", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("SET", TMyColumnType.TColumnType.dtString)
    _List.Add(NewColumnType)
  End Sub

  ''' <summary>
  ''' These eight names are the only ones that DataType maps to dtSpatial.
  ''' </summary>
  Private Sub InitSpatial()
    Dim NewColumnType As TMyColumnType = Nothing
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("GEOMETRY", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("POINT", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("LINESTRING", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("POLYGON", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MULTIPOINT", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MULTILINESTRING", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("MULTIPOLYGON", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
    ' -----------------------------------------------------------------
    NewColumnType = New TMyColumnType("GEOMETRYCOLLECTION", TMyColumnType.TColumnType.dtSpatial)
    _List.Add(NewColumnType)
  End Sub

  ' The following code was added by Visual Basic to correctly 
  ' implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' After disposal _List is Nothing, so Count, DataType, Items and DataLength's callers that
    ' rely on the list must not be used again.
    If Not Me.disposedValue Then
      _List.Clear()
      _List = Nothing
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Do not change or add Overridable to these methods.
  ' Put cleanup code in Dispose(ByVal disposing As Boolean).
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
