''' <summary>
''' "Test Sending" sends a short message through the first server of SMTPServers (the host assigns
''' cSMTPServers), from that server's user name to itself, and shows each step in lblStatus.
''' </summary>
Public Class frmTest

    Private Sub cmdTestSend_Click(sender As Object, e As EventArgs) Handles cmdTestSend.Click
        Dim cServer As clsServer = SMTPServers()(1)
        Dim cMessage As New clsMessage
        cMessage.CreateFromText("From: " & cServer.Username & vbCrLf & "To: " & cServer.Username & vbCrLf & _
            "Subject: AlveLix test message" & vbCrLf & vbCrLf & "Sent by " & cServer.TitleAndUser & vbCrLf, False)
        Dim cSMTP As New SMTPSSL.clsSMTPWithSSL
        AddHandler cSMTP.Status, AddressOf ShowStatus
        AddHandler cSMTP.SendError, AddressOf ShowStatus
        AddHandler cSMTP.SentMessage, AddressOf ShowSent
        If cSMTP.Connect(cServer) Then cSMTP.SendEmail(cMessage)
        ' QUIT's status is not shown, so the label ends on how the send went.
        RemoveHandler cSMTP.Status, AddressOf ShowStatus
        cSMTP.CloseConnection()
    End Sub

    Private Sub ShowStatus(ByVal strStatus As String)
        lblStatus.Text = strStatus
    End Sub

    Private Sub ShowSent(ByVal Subject As String)
        lblStatus.Text = "Sent: " & Subject
    End Sub

End Class
