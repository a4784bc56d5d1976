''' <summary>
''' Serializable column description with key, foreign-key and ignore flags, its types, and named
''' template values.
''' </summary>
<Serializable()> _
Public Class Column
    Public Name As String
    Public Ignore As Boolean
    Public IsKey As Boolean
    Public IsForeignKey As Boolean
    Public IsVirtualField As Boolean
    Public BaseDataType As String
    Public GenericType As String
    Public NativeFieldType As String
    Public Values As New Dictionary(Of String, PropertyValue)
End Class
