Imports System.IO
Imports Xunit
Imports LibLorbetoWin.Globals

Public Class ServersTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own unique temp file
    ''' path and no test reads another test's saved servers.
    ''' </summary>
    Private ReadOnly ServersFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")

    Private Function NewServer(Title As String, Address As String, User As String, Password As String) As clsServer
        Dim cServer As New clsServer(Address, 995, True, True)
        cServer.Title = Title
        cServer.Username = User
        cServer.Password = Password
        Return cServer
    End Function

    <Fact>
    Public Sub SavedServersLoadBackAndCanBeFoundAndDeleted()
        ' The module-level server lists are shared state that the AddUpdate, lookup and delete
        ' helpers act on, so both are rebuilt before use; the SMTP list gets its own file.
        cPOP3Servers = New clsServers(ServersFile)
        cSMTPServers = New clsServers(ServersFile & ".smtp")
        Dim cFirst As clsServer = NewServer("Home", "pop.home.test", "anne", "pa<ss>&1")
        Dim cSecond As clsServer = NewServer("Work", "pop.work.test", "", "")
        Assert.True(AddUpdatePOP3(cFirst))
        Assert.True(AddUpdatePOP3(cSecond))
        Assert.True(cPOP3Servers.SaveServers())
        ' The username is absent as plain text in the saved file, so it must be stored in encoded
        ' form.
        Assert.DoesNotContain("anne", File.ReadAllText(ServersFile, Text.Encoding.Unicode))

        ' A fresh instance on the same file means every check below comes from what was loaded off
        ' disk, not from memory.
        cPOP3Servers = New clsServers(ServersFile)
        Assert.True(cPOP3Servers.LoadServers())
        Dim cLoaded As clsServer = POP3Server(cFirst.ID)
        Assert.Equal("pop.home.test", cLoaded.Address)
        Assert.Equal(995, cLoaded.Port)
        Assert.True(cLoaded.AuthorisationRqd)
        Assert.True(cLoaded.SSLRqd)
        Assert.Equal("anne", cLoaded.Username)
        ' Markup characters in the password must survive the save and load round trip.
        Assert.Equal("pa<ss>&1", cLoaded.Password)
        Assert.Equal("Home (anne)", cLoaded.TitleAndUser)
        Assert.Equal(cSecond.ID, POP3ServerByTitle("wORK").ID)
        ' Title lookup ignores case, and the display name omits the brackets when the username is
        ' blank.
        Assert.Equal("Work", POP3ServerByTitle("wORK").TitleAndUser)

        Assert.True(DeletePOP3Server(cFirst.ID))
        Assert.Equal(1, POP3Servers().Count)
        ' Lookups for a missing server return a placeholder instead of failing: by ID it is titled
        ' Unknown, and by title it has ID -1.
        Assert.Equal("Unknown", POP3Server(cFirst.ID).Title)
        Assert.Equal(-1, POP3ServerByTitle("Home").ID)
    End Sub

    <Fact>
    Public Sub BlankTitleFallsBackToAddressAndOldPasswordTagStillLoads()
        ' The file is hand-written with a blank Title and wrapped encrypted values, so loading
        ' must accept this layout.
        File.WriteAllText(ServersFile, vbTab & "<SERVERS>" & vbCrLf & "<Server><ID>7</ID><Address>smtp.old.test</Address><Title></Title>" &
            "<Username>" & cEncrypt.EncryptThenWrap("bob") & "</Username><Password>" & cEncrypt.EncryptThenWrap("old secret") &
            "</Password></Server>" & vbCrLf & "</SERVERS>", Text.Encoding.Unicode)
        cSMTPServers = New clsServers(ServersFile)
        Assert.True(cSMTPServers.LoadServers())
        Dim cLoaded As clsServer = SMTPServer(7)
        ' With the Title empty, the address becomes the title, and a case-insensitive title lookup
        ' then finds it.
        Assert.Equal("smtp.old.test", cLoaded.Title)
        Assert.Equal("bob", cLoaded.Username)
        Assert.Equal("old secret", cLoaded.Password)
        Assert.Equal(7, SMTPServerByTitle("SMTP.old.test").ID)
    End Sub

End Class
