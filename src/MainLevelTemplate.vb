''' <summary>
''' Main-level template with prefix and postfix text, empty by default, around its sections.
''' </summary>
<Serializable()> _
Public Class MainLevelTemplate
    Public PrefixTemplate As String = String.Empty
    Public PostFixTemplate As String = String.Empty
    Public Sections As New List(Of SectionTemplate)
End Class
