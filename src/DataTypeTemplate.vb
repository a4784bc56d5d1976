''' <summary>
''' Per-field template entry: level, type and key filters, conditions joined by OrField, optional
''' script check, and its text.
''' </summary>
<Serializable()> _
Public Class DataTypeTemplate
    Public Description As String
    Public Level As Integer
    Public Type As String
    Public FieldType As String
    Public Conditions As New List(Of Condition)
    Public OrField As Boolean
    Public PropertyOperator As String
    Public ScriptLogic As String
    Public EmptyField As Boolean
    Public Template As String
End Class
