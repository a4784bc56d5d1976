''' <summary>
''' A complete template: its ordered main levels and its file name.
''' </summary>
<Serializable()> _
Public Class LayoutTemplate
    Public MainLevels As New List(Of MainLevelTemplate)
    Public FileName As String
End Class
