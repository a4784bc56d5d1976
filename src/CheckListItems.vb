''' <summary>
''' Holds one text value paired with a checked state, both set by the constructor and changeable
''' later through the properties; nothing is validated, so Value may be Nothing.
''' </summary>
Public Class CheckListItems
    Private _checked As Boolean
    Private _value As String


    Public Property Checked() As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal Value As Boolean)
            _checked = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            _value = Value
        End Set
    End Property

    Public Sub New(ByVal newValue As String, ByVal isChecked As Boolean)
        _value = newValue
        _checked = isChecked
    End Sub
End Class
