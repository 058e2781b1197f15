' Example host program. It keeps the local servers that mail/servers starts in server lists,
' sends a message through SMTP with AUTH LOGIN over SSL, fetches the inbox over POP3S, saves each
' message as an .eml file, reads the file back and deletes the message from the server.
' Start the servers first (as root): mail/servers start
Imports System.IO

Module Program

    Sub Main()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "alvelix-example")
        Directory.CreateDirectory(Folder)

        ' The host's settings: one POP3 and one SMTP account, stored with encrypted credentials.
        cPOP3Servers = New clsServers(Path.Combine(Folder, "pop3servers.xml"))
        cSMTPServers = New clsServers(Path.Combine(Folder, "smtpservers.xml"))
        Dim cPOP3 As New clsServer("localhost", 11995, False, True)
        cPOP3.Title = "Local POP3"
        Dim cSMTP As New clsServer("localhost", 11465, True, True)
        cSMTP.Title = "Local SMTP"
        For Each cServer As clsServer In {cPOP3, cSMTP}
            cServer.Username = "alvelix"
            cServer.Password = "secret"
        Next
        cPOP3.DeleteOnRetrieve = True
        AddUpdatePOP3(cPOP3)
        AddUpdateSMTP(cSMTP)
        cPOP3Servers.SaveServers()
        cSMTPServers.SaveServers()

        ' As at the host's next start: the lists are read back from their files.
        cPOP3Servers = New clsServers(Path.Combine(Folder, "pop3servers.xml"))
        cSMTPServers = New clsServers(Path.Combine(Folder, "smtpservers.xml"))
        Console.WriteLine("Servers loaded: " & cPOP3Servers.LoadServers() & ", " & cSMTPServers.LoadServers())
        cPOP3 = POP3ServerByTitle("local pop3")
        cSMTP = SMTPServerByTitle("local smtp")
        Console.WriteLine("POP3: " & cPOP3.TitleAndUser & " at " & cPOP3.Address & ":" & cPOP3.Port)
        Console.WriteLine("SMTP: " & cSMTP.TitleAndUser & " at " & cSMTP.Address & ":" & cSMTP.Port)

        Dim cMessage As New clsMessage
        cMessage.CreateFromText("From: AlveLix <alvelix@localhost>" & vbCrLf & "To: Anne <anne@example.test>" & vbCrLf &
            "Cc: alvelix@localhost" & vbCrLf & "Subject: Hello from AlveLix" & vbCrLf & vbCrLf &
            "This message went out through SMTP and came back over POP3." & vbCrLf, False)
        Dim cSender As New SMTPSSL.clsSMTPWithSSL
        AddHandler cSender.Status, Sub(Text As String) Console.WriteLine("  SMTP: " & Text)
        AddHandler cSender.SendError, Sub(Text As String) Console.WriteLine("  SMTP error: " & Text)
        AddHandler cSender.SentMessage, Sub(Subject As String) Console.WriteLine("  Sent: " & Subject)
        If cSender.Connect(cSMTP) Then cSender.SendEmail(cMessage)
        cSender.CloseConnection()

        Dim cInbox As New Pop3SSL.clsPOP3WithSSL(cPOP3.Username, cPOP3.Password, cPOP3.Address, cPOP3.Port, cPOP3.SSLRqd)
        cInbox.OpenInbox()
        Console.WriteLine(cInbox.MessageCount() & " message(s) in the inbox")
        Dim Number As Integer = 0
        While cInbox.NextEmail(False)
            Number += 1
            Dim cReceived As New clsMessage
            cReceived.CreateFromText(cInbox.MessageData, False)
            Console.WriteLine("Message " & Number & " (" & cInbox.MessageSize & " bytes)")
            Console.WriteLine("  From:    " & cReceived.From)
            Console.WriteLine("  To:      " & cReceived.To_Email & ", Cc: " & cReceived.CC)
            Console.WriteLine("  Subject: " & cReceived.Subject)
            Console.WriteLine("  Date:    " & cReceived.SendDate & " (here: " & cReceived.SendDateInLocalZone & ")")
            Console.WriteLine("  Body:    " & cReceived.StrippedBody)
            cReceived.Filename = Path.Combine(Folder, "Message" & Number & ".eml")
            cReceived.Read = True
            SaveMessage(cReceived)
            Dim cSaved As clsMessage = ReadMessageHeader(cReceived.Filename)
            Console.WriteLine("  Saved as " & cReceived.Filename & ", read back: """ & cSaved.Subject & """, read: " & cSaved.Read)
            If cPOP3.DeleteOnRetrieve Then cInbox.DeleteEmail()
        End While
        cInbox.CloseConnection()
    End Sub

End Module
