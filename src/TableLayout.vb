''' <summary>
''' A table's name, description, named properties and ordered columns.
''' </summary>
<Serializable()> _
Public Class TableLayout
    Public Name As String
    Public Description As String
    Public Properties As New Dictionary(Of String, PropertyValue)
    Public Columns As New List(Of Column)
End Class
