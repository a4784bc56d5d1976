''' <summary>
''' Template section: conditions that select tables, text before and after, a per-field detail line,
''' and data-type entries.
''' </summary>
<Serializable()> _
Public Class SectionTemplate
    Public Description As String
    Public Conditions As New List(Of Condition)
    Public PrefixTemplate As String = String.Empty
    Public PostFixTemplate As String = String.Empty
    Public Detail As String
    Public DataTypes As New List(Of DataTypeTemplate)
End Class
