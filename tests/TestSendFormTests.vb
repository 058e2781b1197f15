Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Clicks frmTest's button with one local SMTP server (aiosmtpd) in the list; needs an X display.
''' </summary>
Public Class TestSendFormTests

    <Fact>
    Public Sub TestSendingDeliversAMessageAndShowsIt()
        MailServerTests.ClearMaildir()
        cSMTPServers = New clsServers(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml"))
        Dim cServer As clsServer = MailServerTests.NewSmtpServer(11025, False, False)
        AddUpdateSMTP(cServer)
        Using cForm As New frmTest
            cForm.Show()
            CType(cForm.Controls.Find("cmdTestSend", True)(0), Button).PerformClick()
            Assert.Equal("Sent: AlveLix test message", cForm.Controls.Find("lblStatus", True)(0).Text)
        End Using
        Assert.Contains("Subject: AlveLix test message", Assert.Single(MailServerTests.FetchAll()))
    End Sub

End Class
