''' <summary>
''' Abstract base for a database-specific schema reader: a subclass overrides the MustOverride
''' members to list databases, tables and stored procedures, and to fill the protected collections
''' with column types, descriptions, keys, indexes and parameters for the object named by TableName,
''' TableSchema or StoredProcedureName. The read-only properties return those same collection
''' instances, not copies, so callers see and can change the subclass's data. The connection
''' properties only store values. Reading ConnectionString first calls BuildConnectionString, so the
''' subclass can replace what the setter stored on each read. The base never sets the fields behind
''' ProviderName or GetReader.
''' </summary>
Public MustInherit Class DataSchema
    Protected nF As Integer
    Protected strSQLType As String = ""
    Protected strFieldName As String
    Protected newcol As Column
    Protected strSQL As String
    Protected colAlreadyExists As Boolean
    Protected columndictionary As Dictionary(Of String, String)
    Protected columnList As New Dictionary(Of String, String)
    Protected reader As IDataReader
    Public MustOverride Sub BuildConnectionString()

    Public MustOverride Sub PopulateTableInfo()
    Public MustOverride Sub PopulateDataTypes()
    Public MustOverride Sub PopulateDescriptions()
    Public MustOverride Sub PopulateIndexes()
    Public MustOverride Sub PopulatePrimaryKeys()
    Public MustOverride Sub CheckIfView()
    Public MustOverride Sub PopulateForeignKeys()
    Public MustOverride Sub PopulateFields()
    Public MustOverride Function GetDatabases() As List(Of String)
    Public MustOverride Function GetTables() As List(Of DBObject)
    Public MustOverride Function GetStoredProcedures() As List(Of DBObject)
    Public MustOverride Sub PopulateParameters()

    Public MustOverride Function GetDataType(ByVal strNativeType As String) As String
    Public MustOverride Function GetGenericColumnType(ByVal strNativeType As String) As String


    Protected _columnTypes As New Dictionary(Of String, String)
    Protected _columnDescriptions As New Dictionary(Of String, String)
    Protected _foreignKeys As New Dictionary(Of String, String())
    Protected _primaryKeys As New Dictionary(Of String, String)
    Protected _foreignTables As New List(Of String())
    Protected _storedProcedure As String
    Protected _dbPort As String
    Protected _columnsList As New List(Of Dictionary(Of String, String))
    Protected _spParameters As New List(Of Dictionary(Of String, String))
    Protected _indexes As New Dictionary(Of String, Index)
    Protected _BuildEntities As Boolean


    Public ReadOnly Property GetReader() As IDataReader
        Get
            Return reader
        End Get
    End Property

    Public ReadOnly Property Indexes() As Dictionary(Of String, Index)
        Get
            Return _indexes
        End Get
    End Property

    Public ReadOnly Property ForeignKeys() As Dictionary(Of String, String())
        Get
            Return _foreignKeys
        End Get
    End Property


    Public ReadOnly Property PrimaryKeys() As Dictionary(Of String, String)
        Get
            Return _primaryKeys
        End Get
    End Property

    Public ReadOnly Property ForeignTables() As List(Of String())
        Get
            Return _foreignTables
        End Get
    End Property

    Public ReadOnly Property ColumnDescriptions() As Dictionary(Of String, String)
        Get
            Return _columnDescriptions
        End Get
    End Property

    Public ReadOnly Property ColumnTypes() As Dictionary(Of String, String)
        Get
            Return _columnTypes
        End Get
    End Property

    Public ReadOnly Property ColumnsList() As List(Of Dictionary(Of String, String))
        Get
            Return _columnsList
        End Get

    End Property

    Protected _Server As String
    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal Value As String)
            _Server = Value
        End Set
    End Property

    Protected _TableName As String
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property

    Protected _TableSchema As String
    Public Property TableSchema() As String
        Get
            Return _TableSchema
        End Get
        Set(ByVal Value As String)
            _TableSchema = Value
        End Set
    End Property


    Public Property StoredProcedureName() As String
        Get
            Return _storedProcedure
        End Get
        Set(ByVal Value As String)
            _storedProcedure = Value
        End Set
    End Property

    Protected _isView As Boolean
    Public Property IsView() As Boolean
        Get
            Return _isView
        End Get
        Set(ByVal Value As Boolean)
            _isView = Value
        End Set
    End Property


    Protected _UserID As String
    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal Value As String)
            _UserID = Value
        End Set
    End Property

    Public Property Port() As String
        Get
            Return _dbPort
        End Get
        Set(ByVal Value As String)
            _dbPort = Value
        End Set
    End Property

    Protected _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property

    Protected _UseAuthentication As Boolean
    Public Property UseAuthentication() As Boolean
        Get
            Return _UseAuthentication
        End Get
        Set(ByVal Value As Boolean)
            _UseAuthentication = Value
        End Set
    End Property


    Protected _DatabaseName As String
    Protected _ConnectionString As String

    Protected _providerName As String
    Public ReadOnly Property ProviderName() As String
        Get
            Return _providerName
        End Get
    End Property


    Public Property DatabaseName() As String
        Get
            Return _DatabaseName
        End Get
        Set(ByVal Value As String)
            _DatabaseName = Value
        End Set
    End Property


    Public Property ConnectionString() As String
        Get
            Me.BuildConnectionString()
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            _ConnectionString = Value
        End Set
    End Property

    Public Property BuildEntities() As Boolean
        Get
            Return _BuildEntities
        End Get
        Set(ByVal Value As Boolean)
            _BuildEntities = Value
        End Set
    End Property

End Class
