' Example host program: plays the part of the mail program that uses AlveLix. It keeps its server
' lists (pop3.xml, smtp.xml) in the folder given first on its command line, and saves fetched
' messages there.
'   AlveLix.Example FOLDER edit pop3|smtp [title]    Edit Server dialog on a new or named server
'   AlveLix.Example FOLDER send FILE.eml             sends the file through the first SMTP server
'   AlveLix.Example FOLDER fetch                     fetches each POP3 inbox into FOLDER
'   AlveLix.Example FOLDER test                      shows the Test Sending form
Imports System.IO

Module Program

    ''' <summary>
    ''' Application.Run and ShowDialog host Windows Forms, which need the main thread in a
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal Args() As String)
        If Args.Length < 2 Then
            Console.WriteLine("Usage: AlveLix.Example FOLDER edit pop3|smtp [title] | send FILE.eml | fetch | test")
            Return
        End If
        Dim Folder As String = Args(0)
        ' Does nothing when the folder already exists; it must exist before either server list or
        ' any fetched message is saved into it.
        Directory.CreateDirectory(Folder)
        ' Both lists are built and loaded before any command runs, since every command reads them
        ' through the title lookups, POP3Servers() or SMTPServers().
        cPOP3Servers = New clsServers(Path.Combine(Folder, "pop3.xml"))
        cSMTPServers = New clsServers(Path.Combine(Folder, "smtp.xml"))
        cPOP3Servers.LoadServers()
        cSMTPServers.LoadServers()
        Try
            Select Case Args(1)
                Case "edit"
                    Edit(Args(2) = "pop3", If(Args.Length > 3, Args(3), ""))
                Case "send"
                    Send(Args(2))
                Case "fetch"
                    Fetch(Folder)
                Case "test"
                    Application.Run(New frmTest)
            End Select
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub Edit(ByVal POP3 As Boolean, ByVal Title As String)
        Dim cServer As clsServer = If(POP3, POP3ServerByTitle(Title), SMTPServerByTitle(Title))
        ' A server with ID -1 is not yet in the list, so it takes the title from the command line
        ' and the dialog opens with it filled in.
        If cServer.ID = -1 Then cServer.Title = Title
        Dim frmEdit As New frmEditServer
        frmEdit.DataToForm(cServer, POP3)
        frmEdit.ShowDialog()
        ' Cancelling or closing the window saves nothing, but the list below is still printed.
        If frmEdit.Cancelled Then
            Console.WriteLine("Cancelled")
        ElseIf POP3 Then
            AddUpdatePOP3(cServer)
            cPOP3Servers.SaveServers()
        Else
            AddUpdateSMTP(cServer)
            cSMTPServers.SaveServers()
        End If
        ' Runs after saving, so a newly added server is listed with the values just entered.
        For Each cListed As clsServer In If(POP3, POP3Servers(), SMTPServers())
            Console.WriteLine(cListed.TitleAndUser & " at " & cListed.Address & ":" & cListed.Port)
        Next
    End Sub

    Private Sub Send(ByVal Filename As String)
        If Not File.Exists(Filename) Then Throw New FileNotFoundException("No such file: " & Filename)
        Dim cMessage As clsMessage = ReadFullMessage(Filename)
        Dim cSender As New SMTPSSL.clsSMTPWithSSL
        AddHandler cSender.Status, Sub(Text As String) Console.WriteLine("Status: " & Text)
        AddHandler cSender.SendError, Sub(Text As String) Console.WriteLine("Send error: " & Text)
        AddHandler cSender.SentMessage, Sub(Subject As String) Console.WriteLine("Sent: " & Subject)
        ' Index 1 is the first SMTP server. When Connect gives False, SendEmail is skipped but
        ' CloseConnection still runs.
        If cSender.Connect(SMTPServers()(1)) Then cSender.SendEmail(cMessage)
        cSender.CloseConnection()
    End Sub

    Private Sub Fetch(ByVal Folder As String)
        Dim Saved As New List(Of String)
        For Each cServer As clsServer In POP3Servers()
            Dim cInbox As New Pop3SSL.clsPOP3WithSSL(cServer.Username, cServer.Password, cServer.Address, cServer.Port, cServer.SSLRqd)
            cInbox.OpenInbox()
            Console.WriteLine(cServer.TitleAndUser & ": " & cInbox.MessageCount() & " message(s)")
            ' False asks for the whole message rather than its headers only.
            While cInbox.NextEmail(False)
                Dim cMessage As New clsMessage
                cMessage.CreateFromText(cInbox.MessageData, False)
                ' The count runs across all servers, so two messages saved in the same second
                ' still get different names, such as …-1.eml and …-2.eml.
                cMessage.Filename = Path.Combine(Folder, Format(Now, "yyyyMMdd-HHmmss") & "-" & (Saved.Count + 1) & ".eml")
                ' A message that fails to save is neither listed nor deleted, so it stays on the
                ' server.
                If Not SaveMessage(cMessage) Then Continue While
                Saved.Add(cMessage.Filename)
                If cServer.DeleteOnRetrieve Then cInbox.DeleteEmail()
            End While
            cInbox.CloseConnection()
        Next
        For Each Filename As String In Saved
            ' A header read gives no MIME parts, so the attachment names come from a second, full
            ' read of the same file.
            Dim cHeader As clsMessage = ReadMessageHeader(Filename)
            Console.WriteLine(Filename)
            Console.WriteLine("  From:        " & cHeader.From)
            Console.WriteLine("  Subject:     " & cHeader.Subject)
            Console.WriteLine("  Sent:        " & cHeader.SendDateInLocalZone)
            Console.WriteLine("  Attachments: " & ReadFullMessage(Filename).AttachmentFilenames)
        Next
    End Sub

End Module
