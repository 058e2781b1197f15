' Sends email messages over one SMTP session, optionally wrapped in SSL/TLS, and reports progress
' and failures through events. Connect opens the socket, checks the 220 greeting and logs in;
' SendEmail then issues MAIL FROM, one RCPT TO per recipient and DATA with the cleaned raw
' message; CloseConnection sends QUIT and closes the TCP client. Every command goes out through
' SendData, and each reply is read as a single line by GetSMTPString from the shared stream and
' reader. The calls must therefore follow this order, with each reply read before the next command
' is sent.
Imports system.Net.Sockets,System.Security.Cryptography.X509Certificates.X509Certificate
Imports system.io,system.text
Imports LibLorbetoWin.Globals
Imports LibLorbetoWin

Namespace SMTPSSL

Public Class clsSMTPWithSSL


    ''' <summary>
    ''' Raised with the server's reply line or an exception message when a step fails; most steps
    ''' raise it and also return False.
    ''' </summary>
    Public Event SendError(ByVal strError As String)
    Public Event SendCancelled()
    Public Event SentMessage(ByVal Subject As String)
    ''' <summary>
    ''' Raised before each protocol step with a short progress text such as "Sending TO:".
    ''' </summary>
    Public Event Status(ByVal strStatus As String)

    ''' <summary>
    ''' The TCP connection, closed by CloseConnection or when GetClientSocket fails.
    ''' </summary>
    Dim TCP1 As TcpClient = Nothing
    ''' <summary>
    ''' Either the raw network stream or an SslStream over it; commands are written here, and
    ''' Nothing marks the connection as closed.
    ''' </summary>
    Dim m_socket As Stream = Nothing
    ''' <summary>
    ''' Reads reply lines as ASCII from the same stream as m_socket.
    ''' </summary>
    Dim Reader As StreamReader = Nothing

    ''' <summary>
    ''' Holds the server name, port, login and SSL flag taken from the clsServer passed to Connect.
    ''' </summary>
    Private Class clsSMTPCredential

        Dim m_user As String
        Dim m_pass As String
        Dim m_server As String
        Dim m_port As Integer
        Dim m_sendStrings() As String = New String() {"user", "pass"}

        Public ReadOnly Property SendStrings() As String()
            Get
                Return Me.m_sendStrings
            End Get
        End Property


        Property User() As String
            Get
                Return Me.m_user
            End Get
            Set(ByVal value As String)
                Me.m_user = value
            End Set
        End Property

        Property Pass() As String
            Get
                Return Me.m_pass
            End Get
            Set(ByVal value As String)
                Me.m_pass = value
            End Set
        End Property

        Property Server() As String
            Get
                Return Me.m_server
            End Get
            Set(ByVal value As String)
                Me.m_server = value
            End Set
        End Property
        Property Port() As Integer
            Get
                Return Me.m_port
            End Get
            Set(ByVal value As Integer)
                Me.m_port = value
            End Set
        End Property

        Dim mvarSSL As Boolean
        Property SSL() As Boolean
            Get
                SSL = mvarSSL
            End Get
            Set(ByVal value As Boolean)
                mvarSSL = value
            End Set
        End Property

        ''' <summary>
        ''' Port arrives as a String and is converted to Integer when stored, so a non-numeric value
        ''' throws here.
        ''' </summary>
        Public Sub New(ByVal User As String, ByVal Pass As String, _
                       ByVal Server As String, ByVal Port As String, _
                                                   ByVal SSL As Boolean)
            Me.m_user = User
            Me.m_pass = Pass
            Me.m_server = Server
            Me.m_port = Port
            mvarSSL = SSL
        End Sub
        Public Sub New()
            Me.m_user = ""
            Me.m_pass = ""
            Me.m_server = ""
            Me.m_port = 0
            mvarSSL = False
        End Sub
    End Class

    ''' <summary>
    ''' Set by each Connect call and read by GetClientSocket, SendUSER and SendPASS.
    ''' </summary>
    Dim m_credential As clsSMTPCredential

    Dim MAX_BUFFER As Integer = 1024

    Dim mvarFrom As string=""
    Dim mvarRecipient As string=""
    Dim mvarSubject As string=""
    Dim mvarInReplyTo As string=""
    Dim mvarCCRecipient As string=""
    Dim mvarBCCRecipient As string=""
    Dim mvarRawMessage As String = ""
    ''' <summary>
    ''' Separator used to join the CC and BCC lists in SendEmail and to split them again in SendCC
    ''' and SendBCC.
    ''' </summary>
    Dim Delimiter As String = ";"
    Dim strTimeZoneBias As String="" 'Bias from UTC

    ''' <summary>
    ''' The UTC offset is computed once here and reused in the Date header of every message sent
    ''' through this instance.
    ''' </summary>
    Public Sub New()
        Dim cTZ As New clsTimezone
        strTimeZoneBias = cTZ.GetTimezoneBias
    End Sub

    ''' <summary>
    ''' Any failure, including a greeting that does not begin with 220, is rethrown as a new
    ''' exception carrying only the message; a login the server refuses returns False instead.
    ''' </summary>
    Public Function Connect(ByVal cServer As clsServer) As Boolean

        Try
            'Get user credentials
            m_credential = New clsSMTPCredential(cServer.Username, cServer.Password, _
                                                 cServer.Address, cServer.Port, cServer.SSLRqd)

            ' GetClientSocket must run first because it sets the stream and reader that
            ' GetSMTPString reads.
            If GetClientSocket() = True Then
                Dim resp As String = GetSMTPString()
                If resp.StartsWith("220") = False Then
                    Throw New Exception("Invalid initial SMTP response")
                End If
                ' EHLO and AUTH LOGIN are used only when the server requires authorisation;
                ' otherwise HELO alone completes the login.
                Return Login(cServer.AuthorisationRqd)
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Opens the TCP connection to the credential's server and port. When SSL is set, it
    ''' authenticates as a TLS client against the server name, then builds the ASCII reader over
    ''' whichever stream is in use. Any failure closes the TCP client and is rethrown with its
    ''' message only.
    ''' </summary>
    Private Function GetClientSocket() As Boolean

        m_socket = Nothing
        Try

            Dim myDns As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(m_credential.Server)

            TCP1 = New TcpClient(m_credential.Server, m_credential.Port)
            If TCP1.Connected Then
                If m_credential.SSL Then
                    m_socket = New System.Net.Security.SslStream(TCP1.GetStream, False)
                    ' The server certificate is checked against m_credential.Server;
                    ' AuthenticateAsClient throws if validation fails, and the catch below turns
                    ' that into a plain exception.
                    CType(m_socket, System.Net.Security.SslStream).AuthenticateAsClient(m_credential.Server)
                Else
                    m_socket = TCP1.GetStream
                End If
                Reader = New StreamReader(m_socket, Encoding.ASCII)
            End If

        Catch ex As Exception
            m_socket = Nothing
            If TCP1 IsNot Nothing Then TCP1.Close()
            Throw New Exception(ex.Message)
        End Try
        If m_socket Is Nothing Then
            Throw New Exception("Error connecting to " & m_credential.Server)
        End If
        MAX_BUFFER = TCP1.ReceiveBufferSize
        Return True
    End Function

    ''' <summary>
    ''' Copies the message's addresses, subject and raw text into fields, then normalises CC and
    ''' BCC, removes the Bcc header when there are BCC recipients and converts line breaks. It then
    ''' runs MAIL FROM, RCPT TO for each recipient and DATA, in that order. The first refused step
    ''' returns False with no further commands. An exception is shown in a message box, raised as
    ''' SendError and also gives False. SentMessage is raised only after the server accepts the
    ''' body.
    ''' </summary>
    Public Function SendEmail(ByVal cMessage As clsMessage) As Boolean

        Dim rv As Boolean = False

        mvarFrom = ExtractEmail(cMessage.From)
        mvarRecipient = ExtractEmail(cMessage.To_Email)
        mvarSubject = cMessage.subject
        mvarInReplyTo = cMessage.InReplyTo

        mvarRawMessage = cMessage.RawMessage

        Dim CCSplit() As String

        ' A list containing ";" is split on ";", otherwise on ",". So "a@x, b@y" gives two pieces,
        ' but a list mixing both separators is split only on ";".
        If (cMessage.CC.Contains(Delimiter)) Then
            CCSplit = Strings.Split(cMessage.CC, Delimiter)
        Else
            CCSplit = Strings.Split(cMessage.CC, ",")
        End If

        Dim cc_All As String = ""

        ' Each piece goes through ExtractEmail and the results are joined with Delimiter, the form
        ' SendCC splits again; a blank CC gives an empty string and no RCPT commands.
        If cMessage.CC.Trim = "" Then
            mvarCCRecipient = ""
        Else
            For idx As Integer = 0 To CCSplit.Length - 1
                cc_All = cc_All & ExtractEmail(CCSplit(idx))
                If idx < CCSplit.Length - 1 Then
                    cc_All = cc_All & Delimiter
                End If
            Next
            mvarCCRecipient = cc_All
        End If


        Dim BCCSplit() As String

        If (cMessage.BCC.Contains(Delimiter)) Then
            BCCSplit = Strings.Split(cMessage.BCC, Delimiter)
        Else
            BCCSplit = Strings.Split(cMessage.BCC, ",")
        End If

        Dim BCC_All As String = ""

        If cMessage.BCC.Trim = "" Then
            mvarBCCRecipient = ""
        Else
            For idx As Integer = 0 To BCCSplit.Length - 1
                BCC_All = BCC_All & ExtractEmail(BCCSplit(idx))
                If idx < BCCSplit.Length - 1 Then
                    BCC_All = BCC_All & Delimiter
                End If
            Next
            mvarBCCRecipient = BCC_All


            'so when a bcc recipient receives an email,
            ' they are shown that they have been bcc'd on this email
            Dim bccStart As Integer = InStr(1, mvarRawMessage, "Bcc:", vbTextCompare)

            If bccStart > 0 Then
                ' The header is taken to end at the CRLF before the next ":" after "Bcc:", so
                ' continuation lines go too. For "To: a" CRLF "Bcc: b" CRLF "Subject: s", bccStart
                ' is 8, the next ":" is at 23 and the CRLF before it is at 14. Left 7 plus Mid
                ' from 16 leaves "To: a" CRLF "Subject: s". If no ":" follows, the text is
                ' unchanged.
                Dim bccEnd As Integer = InStr(bccStart + 5, mvarRawMessage, ":", 0)
                If bccEnd > 0 Then
                    bccEnd = InStrRev(mvarRawMessage, vbCrLf, bccEnd,0)
                    mvarRawMessage = Left(mvarRawMessage, bccStart - 1) & Mid(mvarRawMessage, bccEnd + 2)
                End If
            End If

        End If
        cText.RemoveCRLFFromEnd(mvarRawMessage)
        ' Every line break, whether CRLF, bare CR or bare LF, becomes CRLF, so the body uses CRLF
        ' only, as SMTP requires.
        mvarRawMessage = Replace(Replace(mvarRawMessage, vbCrLf, vbLf), vbCr, vbLf)
        mvarRawMessage = Replace(mvarRawMessage, vbLf, vbCrLf)
        Try

            ' Each step below raises SendError itself before returning False, so this function
            ' only stops at the first refused command.
            If SendFROM(mvarFrom) = False Then
                SendEmail = False
                Exit Function
                'If we can't send to the from then we must exit this function
            End If
            If (SendTO(mvarRecipient)) = False Then
                SendEmail = False
                Exit Function
            End If
            If (SendCC(mvarCCRecipient)) = False Then
                SendEmail = False
                Exit Function
            End If
            If (SendBCC(mvarBCCRecipient)) = False Then
                SendEmail = False
                Exit Function
            End If
            If SendBODY() = False Then
                SendEmail = False
                Exit Function
            End If
            rv = True
            RaiseEvent SentMessage(mvarSubject)

        Catch ex As Exception
            rv = False
            MsgBox(ex.Message)
            RaiseEvent SendError(ex.Message)
        End Try

        Return rv

    End Function

    ''' <summary>
    ''' Appends CRLF and writes the text as ASCII, so characters outside ASCII go out as "?". A
    ''' closed connection or write error raises SendError instead of throwing, and the caller's next
    ''' GetSMTPString read decides the outcome.
    ''' </summary>
    Private Sub SendData(ByVal strData As String)
        If m_socket Is Nothing Then
            RaiseEvent SendError("SMTP connection is closed")
            Exit Sub
        End If

        Try
            Dim buffer() As Byte = Encoding.ASCII.GetBytes(strData & vbCrLf)
            m_socket.Write(buffer, 0, buffer.Length)

        Catch ex As Exception
            RaiseEvent SendError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads exactly one reply line; further lines of a multi-line reply are left for the next
    ''' call, which SendAUTH relies on.
    ''' </summary>
    Private Function GetSMTPString() As String

        If m_socket Is Nothing Then
            Throw New Exception("Connection to SMTP server is closed")

        End If
        Dim Received As String = ""

        Try

            Received = Reader.ReadLine

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Received


    End Function


    ''' <summary>
    ''' Sends the greeting, then, when authorisation is required, runs AUTH LOGIN, the user and the
    ''' password in turn, returning False as soon as one is refused. An exception is logged through
    ''' cLog and also gives False.
    ''' </summary>
    Private Function Login(ByVal AuthRequired As Boolean) As Boolean

        If SendHELO(AuthRequired) = False Then Return False

        'Send USER and PASS command
        Try
            If AuthRequired = True Then
                If (SendAUTH()) Then
                    If (SendUSER()) Then
                        If (SendPASS()) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' QUIT is sent without reading its reply and any error is ignored; then the stream is cleared
    ''' and the TCP client closed. A later call skips QUIT because m_socket is Nothing.
    ''' </summary>
    Public Sub CloseConnection()

        Try

            If m_socket Is Nothing = False Then
                SendQUIT()
            End If
        Catch ex As Exception
        End Try
        m_socket = Nothing
        If TCP1 IsNot Nothing Then TCP1.Close()

    End Sub

    ''' <summary>
    ''' EHLO is used with authorisation, since AUTH belongs to the extended session, and HELO
    ''' otherwise; both announce "localhost". A reply other than 250 raises SendError, and the
    ''' function returns its default False.
    ''' </summary>
    Private Function SendHELO(ByVal AuthRequired As Boolean) As Boolean

        'Send HELO / EHLO command
        Dim H As String
        If AuthRequired = True Then
            H = "EHLO "
        Else
            H = "HELO "
        End If

        RaiseEvent Status("Sending " & H.Trim())

        Dim HeloDomain As String = "localhost"

        cLog.AddAction("Sending " & H & HeloDomain)
        SendData(H & HeloDomain)

        Dim resp As String = GetSMTPString()
        If resp.StartsWith("250") = True Then
            Return True
        Else
            RaiseEvent SendError(resp)
        End If
    End Function

    ''' <summary>
    ''' Only a reply starting with 250 counts as success; anything else raises SendError and returns
    ''' the default False.
    ''' </summary>
    Private Function SendFROM(ByVal FromAddress As String) As Boolean

        'Send MAIL FROM: command
        RaiseEvent Status("Sending FROM:")
        cLog.AddAction("Sending From: " & FromAddress)
        SendData("MAIL FROM: <" & FromAddress & ">")
        Dim Resp As String = GetSMTPString()
        If Resp.StartsWith("250") = True Then
            SendFROM = True
        Else
            RaiseEvent SendError(Resp)
        End If
    End Function

    Private Function SendAUTH() As Boolean

        'Send AUTH LOGIN command
        RaiseEvent Status("Sending LOGIN:")
        SendData("AUTH LOGIN")
        Dim Resp As String = ""
        ' The EHLO reply can span several "250-" lines and SendHELO reads only the first one. This
        ' loop discards the rest until the reply to AUTH LOGIN arrives. A read error is passed on,
        ' which fails the login.
        Do
            Resp = GetSMTPString()
        Loop Until Resp Is Nothing OrElse Resp.StartsWith("250") = False
        If Resp.StartsWith("334") = True Then
            SendAUTH = True
        Else
            RaiseEvent SendError(Resp)
        End If
    End Function

    ''' <summary>
    ''' Sends the user name, encoded by cXML.EncodeMime64String, as the answer to the server's 334
    ''' prompt; a further 334 prompt, for the password, means success.
    ''' </summary>
    Private Function SendUSER() As Boolean

        'Send USER command
        RaiseEvent Status("Sending USER:")
        SendData(cXML.EncodeMime64String(m_credential.User))

        Dim Resp As String = GetSMTPString()


        If Resp.StartsWith("334") = True Then
            SendUSER = True
        Else
            RaiseEvent SendError(Resp)
        End If
    End Function

    ''' <summary>
    ''' A 235 reply means authentication succeeded; any other reply raises SendError and returns
    ''' False.
    ''' </summary>
    Private Function SendPASS() As Boolean

        'Send PASS command
        RaiseEvent Status("Sending PASS:")
        SendData(cXML.EncodeMime64String(m_credential.Pass))

        Dim Resp As String = GetSMTPString()
        If Resp.StartsWith("235") = True Then
            SendPASS = True
        Else
            RaiseEvent SendError(Resp)
        End If

    End Function

    ''' <summary>
    ''' Trims the address and wraps it in angle brackets; only a 250 reply counts as accepted.
    ''' </summary>
    Private Function SendTO(ByVal ToAddress As String) As Boolean

        'Send RCPT TO: command
        RaiseEvent Status("Sending TO:")
        SendData("RCPT TO: <" & ToAddress.Trim & ">")

        Dim Resp As String = GetSMTPString()
        If Resp.StartsWith("250") = True Then
            SendTO = True
        Else
            RaiseEvent SendError(Resp)
        End If
    End Function

    ''' <summary>
    ''' Sends one RCPT TO for each non-blank address in the ";"-separated list. A refused address
    ''' sets the result to False and raises SendError, but the loop still sends the remaining
    ''' addresses; an empty list returns True.
    ''' </summary>
    Private Function SendCC(ByVal CCAddress As String) As Boolean

        SendCC = True
        'Send RCPT TO: command
        Dim Addresses() As String

        Addresses = Split(CCAddress, Delimiter)

        For idx As Integer = 0 To Addresses.Length - 1
            If Addresses(idx).Trim <> "" Then
                RaiseEvent Status("Sending CC " & idx + 1 & " of " & Addresses.Length)
                SendData("RCPT TO: <" & Addresses(idx).Trim & ">")
                Dim Resp As String = GetSMTPString()
                If Resp.StartsWith("250") = False Then
                    SendCC = False
                    RaiseEvent SendError(Resp)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Works as SendCC does, for the BCC list; these recipients' header was removed from the raw
    ''' message in SendEmail.
    ''' </summary>
    Private Function SendBCC(ByVal BCCAddress As String) As Boolean

        SendBCC = True
        'Send RCPT TO: command
        Dim Addresses() As String

        Addresses = Split(BCCAddress, Delimiter)

        For idx As Integer = 0 To Addresses.Length - 1
            If Addresses(idx).Trim <> "" Then
                RaiseEvent Status("Sending BCC " & idx + 1 & " of " & Addresses.Length)
                SendData("RCPT TO: <" & Addresses(idx).Trim & ">")
                Dim Resp As String = GetSMTPString()
                If Resp.StartsWith("250") = False Then
                    SendBCC = False
                    RaiseEvent SendError(Resp)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Sends DATA and continues only on a 354 reply, then writes the Date header and the message
    ''' and expects 250 once the server has taken it.
    ''' </summary>
    Private Function SendBODY() As Boolean
        SendData("DATA")

        Dim Resp As String
        SendBODY = False
        Resp = GetSMTPString()

        If Resp.StartsWith("354") Then
            RaiseEvent Status("Sending BODY")
            ' The Date header is written first, ahead of the raw headers, formatted as weekday,
            ' day, month, year and time, then an offset such as "+0100".
            ' English names are used whatever the culture, as the header requires.
            SendData("Date: " & Now().ToString("ddd, d MMM yyyy HH:mm:ss ", Globalization.CultureInfo.InvariantCulture) & strTimeZoneBias)
            ' Together with the CRLF added by SendData, this ends the data with CRLF "." CRLF,
            ' which the server reads as end of message. A line of the message that begins with "."
            ' gets a second one, which the server removes.
            SendData(Mid(Replace(vbCrLf & mvarRawMessage, vbCrLf & ".", vbCrLf & ".."), 3) & vbCrLf & vbCrLf & ".")

            ' This reply follows the terminating "." line and reports whether the server accepted
            ' the whole message.
            Resp = GetSMTPString()

            If Resp.StartsWith("250") Then
                SendBODY = True
            End If
        Else
            RaiseEvent Status("Unable to send BODY")
        End If

        ' SendError carries the last reply read: either the refused DATA reply or the reply to the
        ' message.
        If SendBODY = False Then RaiseEvent SendError(Resp)

    End Function

    Private Sub SendQUIT()

        RaiseEvent Status("Sending QUIT")
        SendData("QUIT")

    End Sub
End Class
End Namespace
