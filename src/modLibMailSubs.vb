''' <summary>
''' Gives callers one entry point to the two shared server lists. Each lookup by ID or title,
''' add-or-replace, delete and full listing is passed straight to the POP3 or SMTP list object, and
''' its result comes back unchanged. No call adds checks of its own, so a missing ID or title
''' behaves however the list object handles it. Both lists must be assigned before any call, or it
''' throws a NullReferenceException.
''' </summary>
Public Module modLibMailSubs
    Public Function POP3Server(ByVal ID As Integer) As AlveLix.clsServer
        POP3Server = cPOP3Servers.Server(ID)
    End Function

    Public Function POP3ServerByTitle(ByVal Title As String) As AlveLix.clsServer
        POP3ServerByTitle = cPOP3Servers.ServerByTitle(Title)
    End Function

    Public Function AddUpdatePOP3(ByRef cPOP3 As clsServer) As Boolean
        AddUpdatePOP3 = cPOP3Servers.AddReplace(cPOP3)
    End Function


    Public Function DeletePOP3Server(ByVal ID As Integer) As Boolean
        DeletePOP3Server = cPOP3Servers.Delete(ID)
    End Function

    Public Function POP3Servers() As Collection
        POP3Servers = cPOP3Servers.Servers
    End Function

    Public Function SMTPServers() As Collection
        SMTPServers = cSMTPServers.Servers
    End Function

    Public Function SMTPServer(ByVal ID As Integer) As AlveLix.clsServer
        SMTPServer = cSMTPServers.Server(ID)
    End Function

    Public Function SMTPServerByTitle(ByVal Title As String) As AlveLix.clsServer
        SMTPServerByTitle = cSMTPServers.ServerByTitle(Title)
    End Function

    Public Function AddUpdateSMTP(ByRef cSMTP As AlveLix.clsServer) As Boolean
        AddUpdateSMTP = cSMTPServers.AddReplace(cSMTP)
    End Function


    Public Function DeleteSMTPServer(ByVal ID As Integer) As Boolean
        DeleteSMTPServer = cSMTPServers.Delete(ID)
    End Function

End Module
