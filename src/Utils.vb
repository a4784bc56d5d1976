Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class Utils

    Public Shared Function LoadSerializedFile(ByVal strFileName As String) As Object
        Dim bformatter As New BinaryFormatter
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
            readObject = bformatter.Deserialize(stream)
            readObject.FileName = strFileName
        End If
        stream.Close()
        Return readObject
    End Function

    Public Shared Sub SaveFile(ByVal strPath As String, ByVal serializeobject As Object)

        Dim bObject As New BinaryFormatter()
        Dim stream As Stream = New FileStream(strPath, FileMode.Create)
        bObject.Serialize(stream, serializeobject)
        stream.Close()


    End Sub

End Class
