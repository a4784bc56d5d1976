''' <summary>
''' Event data for a reported failure, carrying the caught exception, a procedure string and a
''' message, all set once by the constructor into public fields.
''' </summary>
Public Class EventErrorArgs
    Inherits System.EventArgs

    Public ex As Exception
    Public procedure As String
    Public errormessage As String

    Public Sub New(ByVal exp As Exception, ByVal eprocedure As String, ByVal errormsg As String)
        ex = exp
        procedure = eprocedure
        errormessage = errormsg
    End Sub

End Class
