Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Opens the dialog as a host does; needs an X display (Xvfb).
''' </summary>
Public Class EditServerTests

    ''' <summary>
    ''' Searches nested containers too, so controls inside panels are found; a name not found gives
    ''' an empty array and the index throws.
    ''' </summary>
    Private Shared Function Find(cForm As Form, Name As String) As Control
        Return cForm.Controls.Find(Name, True)(0)
    End Function

    ''' <summary>
    ''' Shows the dialog, runs UserAction once it is on screen, and gives back the port box's text as shown.
    ''' </summary>
    Private Shared Function ShowDialogAndDo(cForm As frmEditServer, UserAction As Action) As String
        ' ShowDialog blocks until the form closes, so the work runs in the Shown handler, and
        ' UserAction must end by closing the dialog or the test never returns. The port text is
        ' read before UserAction changes anything.
        Dim PortShown As String = Nothing
        AddHandler cForm.Shown, Sub()
                                    PortShown = Find(cForm, "txtPort").Text
                                    UserAction()
                                End Sub
        cForm.ShowDialog()
        Return PortShown
    End Function

    <Fact>
    Public Sub OkKeepsTheEditWhileCancelAndCloseDropIt()
        ' Port 0 is given, yet the dialog is expected to show 110 for a POP3 server.
        Dim cServer As New clsServer("pop.example.test", 0)
        Dim cForm As New frmEditServer
        cForm.DataToForm(cServer, True)
        Dim KeptOpen As Boolean
        Dim PortShown As String = ShowDialogAndDo(cForm, Sub()
                                                            Find(cForm, "txtTitle").Text = "Home"
                                                            ' A port that is not a number must make OK keep the
                                                            ' dialog open and leave the server untouched, which
                                                            ' KeptOpen records.
                                                            Find(cForm, "txtPort").Text = "pop"
                                                            CType(Find(cForm, "cmdOk"), Button).PerformClick()
                                                            KeptOpen = cForm.Visible AndAlso cServer.Title = ""
                                                            ' With a valid port the second OK closes the dialog
                                                            ' and copies every edited field into cServer.
                                                            Find(cForm, "txtPort").Text = "995"
                                                            Find(cForm, "txtUsername").Text = "anne"
                                                            CType(Find(cForm, "cmdOk"), Button).PerformClick()
                                                        End Sub)
        Assert.Equal("110", PortShown)
        Assert.True(KeptOpen)
        Assert.False(cForm.Cancelled)
        Assert.Equal("Home", cServer.Title)
        Assert.Equal(995, cServer.Port)
        Assert.Equal("anne", cServer.Username)

        ' Port 0 with the third argument True; the dialog is expected to show 25 and the auth
        ' check box ticked with its panel visible.
        Dim cSMTP As New clsServer("smtp.example.test", 0, True)
        cForm = New frmEditServer
        cForm.DataToForm(cSMTP, False)
        Dim AuthShown As Boolean
        PortShown = ShowDialogAndDo(cForm, Sub()
                                               Dim chkAuth As CheckBox = CType(Find(cForm, "chkAuth"), CheckBox)
                                               AuthShown = chkAuth.Visible AndAlso chkAuth.Checked AndAlso Find(cForm, "panelAuth").Visible
                                               Find(cForm, "txtTitle").Text = "Dropped"
                                               ' Cancel must drop the typed title, so cSMTP keeps
                                               ' an empty one.
                                               CType(Find(cForm, "cmdCancel"), Button).PerformClick()
                                           End Sub)
        Assert.Equal("25", PortShown)
        Assert.True(AuthShown)
        Assert.True(cForm.Cancelled)
        Assert.Equal("", cSMTP.Title)

        ' Closing the window without either button also counts as cancelled.
        cForm = New frmEditServer
        cForm.DataToForm(cSMTP, False)
        ShowDialogAndDo(cForm, Sub() cForm.Close())
        Assert.True(cForm.Cancelled)
    End Sub

End Class
