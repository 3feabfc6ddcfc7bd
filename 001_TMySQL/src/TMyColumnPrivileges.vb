''' <summary>
''' Describes the Column-Level Privileges object
''' </summary>
''' <remarks></remarks>
Public Class TMyColumnPrivileges
#Region "Members"
    ''' <summary>
    ''' Fields are Friend so that TMyColumnPrivilegesList.Refresh can fill them. Outside the
    ''' assembly an instance is read-only.
    ''' </summary>
    Friend _TableName As String
    Friend _ColumnName As String
    Friend _Timestamp As DateTime
    Friend _ColumnPriv As String
    Friend _Db As String
    Friend _Engine As String
    Friend _TableComment As String
    Friend _CreateTime As DateTime
    Friend _UpdateTime As DateTime
    Friend _ColumnType As String
    Friend _ColumnComment As String
#End Region
#Region "Properties"
    Public ReadOnly Property SelectPriv() As Boolean
        Get
            ' Column_priv holds a comma-separated set such as "Select,Update", which makes
            ' SelectPriv and UpdatePriv True and the others False. Contains is case-sensitive, so
            ' the names must match this capitalization.
            Return _ColumnPriv.Contains("Select")
        End Get
    End Property
    Public ReadOnly Property InsertPriv() As Boolean
        Get
            Return _ColumnPriv.Contains("Insert")
        End Get
    End Property
    Public ReadOnly Property UpdatePriv() As Boolean
        Get
            Return _ColumnPriv.Contains("Update")
        End Get
    End Property
    Public ReadOnly Property ReferencesPriv() As Boolean
        Get
            Return _ColumnPriv.Contains("References")
        End Get
    End Property
    ''' <summary>
    ''' Database to which the user has access.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Db() As String
        Get
            Return _Db
        End Get
    End Property
    ''' <summary>
    ''' The table name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TableName() As String
        Get
            Return _TableName
        End Get
    End Property
    ''' <summary>
    ''' The column names of the granted privileges.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnName() As String
        Get
            ' Each instance covers one column of one table. A grant on several columns yields one
            ' instance per column.
            Return _ColumnName
        End Get
    End Property
    ''' <summary>
    ''' The timestamp when the privilege was granted.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Timestamp() As DateTime
        Get
            Return _Timestamp
        End Get
    End Property
    ''' <summary>
    ''' Values that represent the types of privileges to be granted.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnPriv() As String
        Get
            ' This is the raw set string from mysql.columns_priv. The four Priv properties above
            ' are derived from it.
            Return _ColumnPriv
        End Get
    End Property
    ''' <summary>
    ''' TABLES.ENGINE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Engine() As String
        Get
            Return _Engine
        End Get
    End Property
    ''' <summary>
    ''' TABLES.TABLE_COMMENT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TableComment() As String
        Get
            Return _TableComment
        End Get
    End Property
    ''' <summary>
    ''' TABLES.CREATE_TIME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CreateTime() As DateTime
        Get
            ' CreateTime and UpdateTime come from information_schema.tables and describe the
            ' table, not the grant.
            Return _CreateTime
        End Get
    End Property
    ''' <summary>
    ''' TABLES.UPDATE_TIME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpdateTime() As DateTime
        Get
            Return _UpdateTime
        End Get
    End Property
    ''' <summary>
    ''' COLUMNS.COLUMN_TYPE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnType() As String
        Get
            Return _ColumnType
        End Get
    End Property
    ''' <summary>
    ''' COLUMNS.COLUMN_COMMENT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnComment() As String
        Get
            Return _ColumnComment
        End Get
    End Property
#End Region
End Class
