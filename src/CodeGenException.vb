''' <summary>
''' Wraps a code-generation failure, passing the message and the causing exception to the base
''' Exception.
''' </summary>
Public Class CodeGenException
    Inherits Exception

    Public Sub New(ByVal Message As String, ByVal exp As Exception)
        MyBase.New(Message, exp)
    End Sub
End Class
