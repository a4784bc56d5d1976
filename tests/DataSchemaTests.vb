''' <summary>
''' Checks that a DataSchema subclass builds the connection string itself when ConnectionString is
''' read. The nested reader gives every abstract member a no-op or an empty result. It builds its
''' string from Server, DatabaseName and Port, whatever they hold when the build runs.
''' </summary>
Public Class DataSchemaTests

    ' A caller's schema reader derives from DataSchema; this one only builds its connection string.
    Private Class ListReader
        Inherits DataSchema
        ''' <summary>
        ''' The string is formed from the three properties as they stand at the moment of the call.
        ''' </summary>
        Public Overrides Sub BuildConnectionString()
            _ConnectionString = "Server=" & Server & ";Database=" & DatabaseName & ";Port=" & Port
        End Sub
        Public Overrides Sub PopulateTableInfo() : End Sub
        Public Overrides Sub PopulateDataTypes() : End Sub
        Public Overrides Sub PopulateDescriptions() : End Sub
        Public Overrides Sub PopulateIndexes() : End Sub
        Public Overrides Sub PopulatePrimaryKeys() : End Sub
        Public Overrides Sub CheckIfView() : End Sub
        Public Overrides Sub PopulateForeignKeys() : End Sub
        Public Overrides Sub PopulateFields() : End Sub
        Public Overrides Sub PopulateParameters() : End Sub
        Public Overrides Function GetDatabases() As List(Of String)
            Return New List(Of String)
        End Function
        Public Overrides Function GetTables() As List(Of DBObject)
            Return New List(Of DBObject)
        End Function
        Public Overrides Function GetStoredProcedures() As List(Of DBObject)
            Return New List(Of DBObject)
        End Function
        ''' <summary>
        ''' Both type lookups return the native type unchanged.
        ''' </summary>
        Public Overrides Function GetDataType(ByVal strNativeType As String) As String
            Return strNativeType
        End Function
        Public Overrides Function GetGenericColumnType(ByVal strNativeType As String) As String
            Return strNativeType
        End Function
    End Class

    <Fact>
    Public Sub ConnectionStringIsBuiltByTheDerivedReaderWhenRead()
        Dim reader As New ListReader With {.Server = "db1", .DatabaseName = "Shop"}
        ' "stale" is assigned before Port is set. So the expected text shows that the string is
        ' rebuilt on read, rather than kept from this assignment or built when Server and
        ' DatabaseName were set.
        reader.ConnectionString = "stale"
        reader.Port = "5432"

        Assert.Equal("Server=db1;Database=Shop;Port=5432", reader.ConnectionString)
    End Sub

End Class
