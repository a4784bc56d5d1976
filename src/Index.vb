''' <summary>
''' Serializable class with no members of its own.
''' </summary>
<Serializable()> _
Public Class Index
End Class
