Imports System.IO
Imports Xunit

''' <summary>
''' Runs against the local servers that mail/servers starts (Dovecot and aiosmtpd).
''' </summary>
Public Class MailServerTests

    ''' <summary>
    ''' Must match the Maildir, user and password of the local servers; the tests drop and clear
    ''' message files here directly.
    ''' </summary>
    Public Const Maildir As String = "/tmp/alvelix-mail/Maildir"
    Public Const User As String = "alvelix"
    Public Const Password As String = "secret"

    ''' <summary>
    ''' Empties new and cur so each test starts with an empty inbox; tests run one at a time, so no
    ''' other test refills it meanwhile.
    ''' </summary>
    Public Shared Sub ClearMaildir()
        For Each Folder As String In {"new", "cur"}
            For Each Message As String In Directory.GetFiles(Path.Combine(Maildir, Folder))
                File.Delete(Message)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the message straight into the Maildir, bypassing SMTP. Number 2 gives the file name
    ''' 1000000002.M1P1.alvelix, and the tests expect messages back in number order. The text is
    ''' returned so a test can compare sizes.
    ''' </summary>
    Private Shared Function DropMessage(Number As Integer, Subject As String) As String
        Dim Text As String = "From: Anne <anne@example.test>" & vbCrLf & "To: alvelix@localhost" & vbCrLf &
            "Subject: " & Subject & vbCrLf & vbCrLf & Subject & " body" & vbCrLf
        File.WriteAllText(Path.Combine(Maildir, "new", "100000000" & Number & ".M1P1.alvelix"), Text)
        Return Text
    End Function

    ''' <summary>
    ''' Defaults to the plain-text POP3 port and fails the test at once when the login does not
    ''' succeed.
    ''' </summary>
    Private Shared Function OpenInbox(Optional Port As Integer = 11110, Optional SSL As Boolean = False) As Pop3SSL.clsPOP3WithSSL
        Dim cPOP3 As New Pop3SSL.clsPOP3WithSSL(User, Password, "localhost", Port, SSL)
        Assert.True(cPOP3.OpenInbox())
        Return cPOP3
    End Function

    ''' <summary>
    ''' Reads every message whole, so a sending test can see what the server stored.
    ''' </summary>
    Public Shared Function FetchAll() As List(Of String)
        Dim cPOP3 As Pop3SSL.clsPOP3WithSSL = OpenInbox()
        Dim Messages As New List(Of String)
        While cPOP3.NextEmail(False)
            Messages.Add(cPOP3.MessageData)
        End While
        cPOP3.CloseConnection()
        Return Messages
    End Function

    ''' <summary>
    ''' This machine's sockets still open to the port (established, or closed by the server only).
    ''' </summary>
    Private Shared Function OpenSockets(Port As Integer) As List(Of String)
        ' Local end points are returned so a test can subtract a snapshot taken before it
        ' connected; CloseWait counts because a socket the server closed but this side did not is
        ' still open.
        Return (From Connection In Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
                Where Connection.RemoteEndPoint.Port = Port AndAlso (Connection.State = Net.NetworkInformation.TcpState.Established OrElse
                    Connection.State = Net.NetworkInformation.TcpState.CloseWait)
                Select Local = Connection.LocalEndPoint.ToString()).ToList()
    End Function

    <Theory>
    <InlineData(11110, False)>
    <InlineData(11995, True)>
    Public Sub FetchesHeadersThenAWholeMessage(Port As Integer, SSL As Boolean)
        ClearMaildir()
        DropMessage(1, "first")
        Dim Second As String = DropMessage(2, "second")
        ' Taken before connecting, so sockets of other tests or programs are not counted against
        ' this one.
        Dim Before As List(Of String) = OpenSockets(Port)
        Dim cPOP3 As Pop3SSL.clsPOP3WithSSL = OpenInbox(Port, SSL)
        Assert.Equal(2, cPOP3.MessageCount())

        ' True fetches headers only: the subject is there, the body is not.
        Assert.True(cPOP3.NextEmail(True))
        Assert.Contains("Subject: first", cPOP3.MessageData)
        Assert.DoesNotContain("first body", cPOP3.MessageData)

        ' The second argument picks message 2. The dropped text is ASCII with CRLF line ends, so
        ' its length in characters is the size the server reports.
        Assert.True(cPOP3.NextEmail(False, 2))
        Assert.Equal(Second.Length, cPOP3.MessageSize)
        Dim cMessage As New clsMessage
        cMessage.CreateFromText(cPOP3.MessageData, False)
        Assert.Equal("Anne <anne@example.test>", cMessage.From)
        Assert.Equal("second", cMessage.Subject)
        Assert.Equal("second body", cMessage.MessageBody.Trim())
        cPOP3.CloseConnection()
        ' After CloseConnection no socket this test opened may remain.
        Assert.Empty(OpenSockets(Port).Except(Before))
        ' Keeps cPOP3 reachable until after the socket check, so garbage collection cannot release
        ' its socket earlier and let the check pass by chance.
        GC.KeepAlive(cPOP3)
    End Sub

    <Fact>
    Public Sub DeletesOneMessageThenAllTheRest()
        ClearMaildir()
        For Number As Integer = 1 To 3
            DropMessage(Number, "message " & Number)
        Next
        Dim cPOP3 As Pop3SSL.clsPOP3WithSSL = OpenInbox()
        Assert.True(cPOP3.NextEmail(True))
        ' The reopened inbox is expected to hold 2 of the 3, so the deletion must be committed
        ' when the connection closes.
        Assert.True(cPOP3.DeleteEmail())
        cPOP3.CloseConnection()

        cPOP3 = OpenInbox()
        Assert.Equal(2, cPOP3.MessageCount())
        Dim Progress As New List(Of Integer)
        ' Progress gives a running counter per deleted message, 1 then 2 for the two left.
        AddHandler cPOP3.Progress, Sub(Details As String, Counter As Integer) Progress.Add(Counter)
        Assert.True(cPOP3.DeleteAllEmail())
        Assert.Equal({1, 2}, Progress)
        cPOP3.CloseConnection()

        Assert.Equal(0, OpenInbox().MessageCount())
    End Sub

    <Fact>
    Public Sub WrongPop3PasswordIsRefused()
        Dim cPOP3 As New Pop3SSL.clsPOP3WithSSL(User, "wrong", "localhost", 11110, False)
        ' Assert.Throws wants exactly Exception, not a subclass, carrying this message.
        Assert.Equal("login/password not accepted", Assert.Throws(Of Exception)(Function() cPOP3.OpenInbox()).Message)
    End Sub

    ''' <summary>
    ''' After the port come Auth, then SSL; the credentials are the test user's.
    ''' </summary>
    Public Shared Function NewSmtpServer(Port As Integer, Auth As Boolean, SSL As Boolean) As clsServer
        Dim cServer As New clsServer("localhost", Port, Auth, SSL)
        cServer.Username = User
        cServer.Password = Password
        Return cServer
    End Function

    ''' <summary>
    ''' Authenticated submission, authenticated implicit SSL, and plain sending without auth.
    ''' </summary>
    <Theory>
    <InlineData(11587, True, False)>
    <InlineData(11465, True, True)>
    <InlineData(11025, False, False)>
    Public Sub SendsToEveryRecipientAndDropsTheBccHeader(Port As Integer, Auth As Boolean, SSL As Boolean)
        ClearMaildir()
        Dim cMessage As New clsMessage
        cMessage.CreateFromText("From: Anne <anne@example.test>" & vbCrLf & "To: Bob <bob@example.test>" & vbCrLf &
            "Cc: carl@example.test" & vbCrLf & "Bcc: dora@example.test" & vbCrLf & "Subject: Sent" & vbCrLf & vbCrLf &
            "Sent body" & vbCrLf, False)
        Dim cSMTP As New SMTPSSL.clsSMTPWithSSL
        Dim Sent As New List(Of String)
        AddHandler cSMTP.SentMessage, Sub(Subject As String) Sent.Add(Subject)
        Assert.True(cSMTP.Connect(NewSmtpServer(Port, Auth, SSL)))
        Assert.True(cSMTP.SendEmail(cMessage))
        cSMTP.CloseConnection()
        Assert.Equal({"Sent"}, Sent)

        Dim Fetched As String = Assert.Single(FetchAll())
        ' The X-RcptTo line must name all three recipients, the Bcc one included, while no Bcc
        ' header reaches the mailbox.
        Assert.Matches("X-RcptTo: bob@example.test, carl@example.test, dora@example.test\r\n", Fetched)
        Assert.DoesNotContain("Bcc:", Fetched)
        Dim cReceived As New clsMessage
        cReceived.CreateFromText(Fetched, False)
        Assert.Equal("Sent", cReceived.Subject)
        Assert.Equal("carl@example.test", cReceived.CC)
    End Sub

    <Fact>
    Public Sub SendsEveryBodyLineAsWrittenUnderAnyCulture()
        ClearMaildir()
        Dim cMessage As New clsMessage
        ' The body uses bare LF line ends and lines that start with a dot; the fetched text must
        ' show CRLF ends and the dots as written.
        cMessage.PopulateFromMail(New Net.Mail.MailMessage("anne@example.test", "bob@example.test", "Lines", "one" & vbLf & ".two" & vbLf & "." & vbLf & "three"))
        Dim cSMTP As New SMTPSSL.clsSMTPWithSSL
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under fr-FR, day and month names would be French, yet the Date header must keep the
        ' English names the regex checks. Finally restores the culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Assert.True(cSMTP.Connect(NewSmtpServer(11025, False, False)))
            Assert.True(cSMTP.SendEmail(cMessage))
            cSMTP.CloseConnection()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try

        Dim Fetched As String = Assert.Single(FetchAll())
        Assert.Matches("\r\nDate: (Mon|Tue|Wed|Thu|Fri|Sat|Sun), \d+ (Jan|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec) \d{4} ", Fetched)
        Assert.EndsWith(vbCrLf & vbCrLf & "one" & vbCrLf & ".two" & vbCrLf & "." & vbCrLf & "three" & vbCrLf & vbCrLf, Fetched)
    End Sub

    <Fact>
    Public Sub WrongSmtpPasswordFailsTheConnect()
        Dim cServer As clsServer = NewSmtpServer(11587, True, False)
        cServer.Password = "wrong"
        Dim cSMTP As New SMTPSSL.clsSMTPWithSSL
        Dim Errors As New List(Of String)
        AddHandler cSMTP.SendError, Sub(Text As String) Errors.Add(Text)
        Assert.False(cSMTP.Connect(cServer))
        ' 535 is the SMTP reply for rejected authentication; exactly one SendError is expected.
        Assert.StartsWith("535", Assert.Single(Errors))
    End Sub

    <Fact>
    Public Sub RefusedRecipientFailsTheSend()
        Dim cMessage As New clsMessage
        ' The address bob has no domain, so the server is expected to refuse it with a 5xx reply.
        cMessage.CreateFromText("From: anne@example.test" & vbCrLf & "To: bob" & vbCrLf & "Subject: Refused" & vbCrLf & vbCrLf & "x" & vbCrLf, False)
        Dim cSMTP As New SMTPSSL.clsSMTPWithSSL
        Dim Errors As New List(Of String)
        AddHandler cSMTP.SendError, Sub(Text As String) Errors.Add(Text)
        ' SentMessage also writes into Errors, so Assert.Single fails if the message is reported
        ' sent as well as refused.
        AddHandler cSMTP.SentMessage, Sub(Subject As String) Errors.Add("sent " & Subject)
        Assert.True(cSMTP.Connect(NewSmtpServer(11587, True, False)))
        Assert.False(cSMTP.SendEmail(cMessage))
        cSMTP.CloseConnection()
        Assert.StartsWith("5", Assert.Single(Errors))
    End Sub

End Class
