Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Public Class Utils

    ''' <summary>
    ''' Reads through SavedTypesBinder, so an unlisted type stops the read with a
    ''' SerializationException before any object of it is built; the Finally block closes the stream
    ''' whether or not reading succeeds. A missing or locked file throws from the FileStream
    ''' constructor.
    ''' </summary>
    Public Shared Function LoadSerializedFile(ByVal strFileName As String) As Object
        Dim bformatter As New BinaryFormatter
        bformatter.Binder = New SavedTypesBinder
        Dim readObject As Object
        Dim stream As FileStream
        Try
            stream = New FileStream(strFileName, FileMode.Open)

        Catch e As Exception
            Throw e
        End Try


        If stream Is Nothing Then
            readObject = Nothing
        Else
            Try
                readObject = bformatter.Deserialize(stream)
                ' Late-bound assignment: the loaded object must have a settable FileName, as
                ' ConfigSettings does, or this throws MissingMemberException; it replaces the
                ' saved path with the path just read.
                readObject.FileName = strFileName
            Finally
                stream.Close()
            End Try
        End If
        Return readObject
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites any existing file at strPath; every object in the graph must be
    ''' serializable, and LoadSerializedFile can read back only graphs the binder accepts.
    ''' </summary>
    Public Shared Sub SaveFile(ByVal strPath As String, ByVal serializeobject As Object)

        Dim bObject As New BinaryFormatter()
        Dim stream As Stream = New FileStream(strPath, FileMode.Create)
        Try
            bObject.Serialize(stream, serializeobject)
        Finally
            stream.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Lets a saved file hold only the library's own classes, strings and primitives, and the
    ''' generic collections of them that those classes use; any other type is refused before it
    ''' is built.
    ''' </summary>
    Private Class SavedTypesBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' KeyValuePair and the default string comparer's generic type are listed because a saved
        ''' Dictionary stores its entries as a KeyValuePair array and also stores its comparer.
        ''' </summary>
        Private Shared ReadOnly SavedCollections() As Type = {GetType(Dictionary(Of ,)), GetType(List(Of )), GetType(KeyValuePair(Of ,)),
                                                             GetType(ComponentModel.BindingList(Of )), EqualityComparer(Of String).Default.GetType().GetGenericTypeDefinition()}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim savedType As Type = Type.GetType(typeName & ", " & assemblyName)
            If savedType Is Nothing OrElse Not IsSavedType(savedType) Then
                Throw New SerializationException("A saved file may not hold the type " & typeName)
            End If
            Return savedType
        End Function

        Private Shared Function IsSavedType(ByVal savedType As Type) As Boolean
            ' Example: Dictionary(Of String, String()) passes because its definition is listed,
            ' String passes, and String() passes through its element type; Decimal and DateTime
            ' are not primitives, so they are refused.
            If savedType.IsArray Then Return IsSavedType(savedType.GetElementType())
            If savedType.Assembly Is GetType(Utils).Assembly OrElse savedType Is GetType(String) OrElse savedType.IsPrimitive Then Return True
            Return savedType.IsGenericType AndAlso Array.IndexOf(SavedCollections, savedType.GetGenericTypeDefinition()) >= 0 AndAlso
                savedType.GetGenericArguments().All(AddressOf IsSavedType)
        End Function
    End Class

End Class
