''' <summary>
''' Drives SendMail's entry point with bad argument lists and checks the start of what it prints,
''' captured from the console.
''' </summary>
Public Class SendMailTests

    Private Shared Function Output(ByVal args() As String) As String
        Dim oldOut As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            SendMail.Start.MainRun(args)
        Finally
            ' Restored in Finally so a throwing MainRun cannot leave later tests writing into this
            ' StringWriter.
            Console.SetOut(oldOut)
        End Try
        Return sw.ToString
    End Function

    ' Too few arguments print the usage; a malformed address prints the error.
    <Fact>
    Public Sub BadArgumentsPrintUsageOrError()
        Assert.StartsWith("Usage SendMail.exe <to> <from> <subject> <body>", Output({"customer@shop.example", "staff@registerkey.example"}))
        Assert.StartsWith("Unknown Exception occurred", Output({"customer@shop.example", "not an address", "Licence Code", "code"}))
    End Sub

End Class
