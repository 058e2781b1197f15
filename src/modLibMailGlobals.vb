''' <summary>
''' Shared POP3 and SMTP server lists, left as Nothing until assigned.
''' </summary>
Public Module modLibMailGlobals
    Public cPOP3Servers As clsServers
    Public cSMTPServers As clsServers
End Module
