Public Class frmEditServer
    Dim cServer As clsServer
    Public Cancelled As Boolean

    Public Sub DataToForm(ByRef ServerToEdit As clsServer, POP3 As Boolean)
        cServer = ServerToEdit
        ' POP3 always shows the login fields, with no checkbox. Otherwise panelAuth follows
        ' chkAuth through its CheckedChanged handler.
        If POP3 Then
            chkDeleteOnRetrieve.Visible = True
            chkAuth.Visible = False
            panelAuth.Visible = True
        Else
            chkDeleteOnRetrieve.Visible = False
            chkAuth.Visible = True
        End If
        ' A port of 0 counts as unset. The default (110 for POP3, 25 otherwise) is written to
        ' cServer itself, not only shown in the box.
        If cServer.Port = 0 Then
            If POP3 Then
                cServer.Port = 110
            Else
                cServer.Port = 25
            End If
        End If

        txtAddress.Text = cServer.Address
        chkAuth.Checked = cServer.AuthorisationRqd
        txtPassword.Text = cServer.Password
        txtPort.Text = cServer.Port
        chkSSL.Checked = cServer.SSLRqd
        txtTitle.Text = cServer.Title
        txtUsername.Text = cServer.Username
        chkDeleteOnRetrieve.Checked = cServer.DeleteOnRetrieve
        chkStopAtLast.Checked = cServer.StopAtLast
    End Sub

    Private Sub chkAuth_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuth.CheckedChanged
        panelAuth.Visible = chkAuth.Checked
    End Sub

    ''' <summary>
    ''' Every field is copied back, including hidden ones such as the password when authorisation is
    ''' off.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' form to server object
        ' A port that is not a whole number keeps the dialog open, with the port box selected.
        If Not Integer.TryParse(txtPort.Text, New Integer) Then
            txtPort.Focus()
            Exit Sub
        End If
        cServer.Address = txtAddress.Text
        cServer.AuthorisationRqd = chkAuth.Checked
        cServer.Password = txtPassword.Text
        cServer.Port = txtPort.Text
        cServer.SSLRqd = chkSSL.Checked
        cServer.Title = txtTitle.Text
        cServer.Username = txtUsername.Text
        cServer.DeleteOnRetrieve = chkDeleteOnRetrieve.Checked
        cServer.StopAtLast = chkStopAtLast.Checked
        ' Set Cancelled before hiding. Hide keeps the form alive so the caller can read it.
        Cancelled = False
        Hide()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Cancelled = True
        Hide()
    End Sub

    Private Sub frmEditServer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a user close while the dialog is shown counts as a cancel. Other close reasons, and
        ' the FormClosing that Mono raises when OK or Cancel hides the dialog, leave Cancelled as
        ' it was.
        If e.CloseReason = CloseReason.UserClosing AndAlso Visible Then
            Cancelled = True
        End If
    End Sub

    Private Sub frmEditServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
