''' <summary>
''' A string value, plus a checked flag that is set once and kept private.
''' </summary>
<Serializable()> _
Public Class PropertyValue
    Public Value As String
    Private _checked As Boolean

    Public Sub New(ByVal newValue As String, ByVal isChecked As Boolean)
        Value = newValue
        _checked = isChecked
    End Sub
End Class
