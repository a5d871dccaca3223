Imports System
Imports System.Net.Mail

Namespace SendMail
Public Class usage
  Public Sub DisplayUsage()
    Console.WriteLine("Usage SendMail.exe <to> <from> <subject> <body>")
    Console.WriteLine("<to> the addresses of the email recipients")
    Console.WriteLine("<from> your email address")
    Console.WriteLine("<subject> subject of your email")
    Console.WriteLine("<body> the text of the email")
    Console.WriteLine("Example:")
    Console.WriteLine("SendMail.exe SomeOne@contoso.com;SomeOther@contoso.com Me@contoso.com Hi hello")
  End Sub
End Class

Public Class Start
    Public Shared Sub MainRun(ByVal args() As String)
        Try
            Try
                ' MailMessage takes the sender first, so args(1) is the from address and args(0)
                ' the recipient text, the reverse of the order shown in the usage text.
                Dim mail As New MailMessage(args(1), args(0))
                Dim sender As New MailAddress(args(1))
                mail.Subject = args(2)
                mail.Body = args(3)
                mail.Sender = sender
                ' Failures while sending are caught here and printed to the console, so they never
                ' reach the usage or outer handlers.
                Try
                    Dim sp As New SmtpClient("smtp.streamyx.com")
                    sp.Send(mail)
                Catch e As Exception
                    Console.WriteLine("{0}", e.Message)
                    Console.WriteLine("Here is the full error message")
                    Console.Write("{0}", e.ToString())
                End Try

            Catch e As IndexOutOfRangeException
                ' With fewer than four arguments, indexing args throws IndexOutOfRangeException,
                ' so the usage text is printed instead of an error.
                Dim u As New usage()
                u.DisplayUsage()
            End Try
        Catch e As Exception
            ' Other errors while building the message, such as a malformed address, reach this
            ' handler because the inner catch takes only index errors.
            Console.WriteLine("Unknown Exception occurred {0}", e.Message)
            Console.WriteLine("Here is the Full Error Message")
            Console.WriteLine("{0}", e.ToString())
        End Try
    End Sub
End Class
End Namespace
