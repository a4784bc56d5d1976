''' <summary>
''' A named server with credentials, and its databases keyed by name.
''' </summary>
<Serializable()> _
Public Class DatabaseServer
    Public Name As String
    Public UserName As String
    Public Password As String
    Public Databases As New Dictionary(Of String, Database)
    Public FileName As String
End Class
