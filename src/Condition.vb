''' <summary>
''' One comparison that a template applies: property name, operator and value.
''' </summary>
<Serializable()> _
Public Class Condition
    Public CompProperty As String
    Public CompOperator As String
    Public CompValue As String
End Class
