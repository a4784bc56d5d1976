''' <summary>
''' A data source, with its tables keyed by name.
''' </summary>
<Serializable()> _
Public Class Database
    Public DataSourceName As String
    Public ConnectionString As String
    Public TableLayouts As New Dictionary(Of String, TableLayout)
End Class
