Imports System.IO

''' <summary>
''' Sends a mail through BelneVo, as a COM client would, into a mailbox store that it lays out in the
''' temp folder (server mail.example.test, mailboxes alice and bob), and prints what arrived.
''' </summary>
Module Program
    Sub Main()
        Dim root As String = Path.Combine(Path.GetTempPath(), "BelneVoExampleStore")
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Directory.CreateDirectory(Path.Combine(root, "mail.example.test", "bob@example.test", "Inbox"))
        File.WriteAllLines(Path.Combine(root, "mail.example.test", "accounts.txt"), {"alice;EXAMPLE;secret;alice@example.test", "bob;EXAMPLE;secret;bob@example.test"})
        Environment.SetEnvironmentVariable("EWS_STORE_ROOT", root)

        Dim mailer As Object = CreateObject("BelneVo.BelneVo")
        Dim sent As Boolean = mailer.SendMail("mail.example.test", "alice", "EXAMPLE", "secret", "bob@example.test", "Hello Bob", "Sent through BelneVo.")
        Console.WriteLine("Sent: " & sent)
        For Each mail As String In Directory.GetFiles(Path.Combine(root, "mail.example.test", "bob@example.test", "Inbox"), "*.eml")
            Console.WriteLine("In Bob's Inbox: " & mail)
            Console.WriteLine(File.ReadAllText(mail))
        Next
    End Sub
End Module
