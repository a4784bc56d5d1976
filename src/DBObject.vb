''' <summary>
''' Serializable class with no members; schema readers return lists of it.
''' </summary>
<Serializable()> _
Public Class DBObject
End Class
