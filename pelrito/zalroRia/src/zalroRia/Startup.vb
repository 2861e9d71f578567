' Entry point that passes the command-line arguments to a new Form1 and runs it until that form
' closes.
Namespace zalroRia
Public Class Startup
    Public Shared Sub Main(ByVal args As String())
        Application.Run(New Form1(args))
    End Sub
End Class
End Namespace
