' Declares what a table-like object must expose: name, schema, comment and source text, column
' count, triggers by index, a DataTable with Conditions, Limit, Offset and PrefixLength settings,
' refresh, copy and save operations, a row count and its TMyQuery.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Interface IHasColumns
  ReadOnly Property TableName As String
  ReadOnly Property TableSchema As String
  ReadOnly Property ColumnCount As Integer
  ReadOnly Property Triggers(Index As Integer) As TMyTrigger
  ReadOnly Property TriggerCount As Integer
  Sub RefreshTrigger()
  ReadOnly Property Source As String
  Sub RefreshColumn()
  ReadOnly Property TableComment As String
  ReadOnly Property DataTable As DataTable
  Property Conditions As String
  Sub RefreshData()
  Property Limit As Integer
  Property Offset As Integer
  Sub CopyData()
  Sub SaveData(AFileName As String)
  Sub RefreshAll()
  Sub RefreshDefinition()
  Function GetCardinarySet(AColumnName As String) As DataTable
  Property PrefixLength As Integer
  Function GetRowCount() As Integer
  ReadOnly Property Query As TMyQuery

End Interface
