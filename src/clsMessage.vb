Imports LibSpacejock
Imports LibSpacejock.SJFile
Imports System.Text
Imports LibLorbetoWin.Globals.modGlobals
Imports AlveLix.modMailSubs
Imports System.Net.Mail

''' <summary>
''' Holds one parsed message. CreateFromText fills the fields from raw text, and RawMessage gives
''' the text back with the client's X-Message-* headers updated.
''' </summary>
Public Class clsMessage
    'Minimal class to handle email messages

    Private Const Modulename = "clsMessage"

    'MimeParts collection to hold all message parts
    'first part is main message, subsequent parts are attached files
    Private m_RawMessage As String = ""
    ''' <summary>
    ''' A 1-based Collection of clsMimeType in the order the parts appear, with nested multipart
    ''' sections flattened.
    ''' </summary>
    Private MimeParts As Collection
    Private mvarAttachmentNames As Collection

    Public HeaderOnly As Boolean
    Public StrippedBody As String = ""
    Public HtmlStrippedBody As String = ""
    Public SpamSplit As String = ""
    Public ContentTypeMain As String = ""

    'For following private values, access via Properties
    Private m_strReturnPath As String = ""
    Private m_strReceived As String = ""
    Private m_strReceiveDate As String = ""
    Private m_strSendDate As String = ""
    Private m_strUserAgent As String = ""
    Private m_strOrigIP As String = ""
    Private m_strMessageID As String = ""
    Private m_strMessageTo As String = ""
    Private m_strFrom As String = ""
    Private m_strSubject As String = ""
    Private m_strReplyTo As String = ""
    Private m_To As String = ""
    Private m_DeliveredTo As String = ""
    Private m_strSender As String = ""
    Private m_strCC As String = ""
    Private m_strBCC As String = ""
    Private m_strInReplyTo As String = ""
    Private m_strReferences As String = ""
    Private m_strKeywords As String = ""
    Private m_strComments As String = ""
    Private m_strEncrypted As String = ""
    Private m_strMessageText As String = ""
    Private m_strMessageBody As String = ""
    Private m_strHeaders As String = ""
    Private m_iFromAccountID As Integer
    Private m_sSize As Single
    Private m_lColour As System.Drawing.Color
    Private m_strFilename As String = ""
    Private m_strZipContainer As String = ""
    Private mvarZipped As Boolean
    Private m_strDestFolder As String = ""
    Private m_bHasAttachment As Boolean
    Private mvarEncodedSubject As String = ""
    Private mvarEncodedReplyTo As String = ""
    Private mvarEncodedSender As String = ""
    Private mvarEncodedFrom As String = ""
    Private mvarEncodedTo_Email As String = ""
    Private mvarEncodedDeliveredTo As String = ""

    Public YMLFilename As String = ""
    Public IdxRec As Integer
    Public YMLFileLoc As Integer
    Public YMLFileEndLoc As Integer
    Public InYMLFile As Boolean

    Private mvarUnicode As Boolean

    Private mvarDeleted As Boolean
    Private mvarRead As Boolean
    Private mvarTAGS As String = ""
    Private mvarXEnvelopeTo As String = ""

    'Number of emails attached to this email
    Private AttachedEmailCount As Short

    'Additional header fields
    Public Replied As Boolean
    Public HighPriority As Boolean
    Public XSpamStatus As String = ""
    Public XSpamReport As String = ""
    Public XMailer As String = ""
    Public FilterReason As String = ""
    Public Ignored As Boolean 'This flag goes true when a filter rule has marked it to be ignored
    Public Suspicious As Boolean 'This flag goes true when a filter rule has marked it to be checked for spam
    Public Bayes As Single 'Bayes value of this email
    Public BlockedSender As Boolean
    Public BlockedRecip As Boolean
    Public DomainKey As String = "" 'DomainKey signature, used to validate that the email was actually sent
    Public ReturnReceiptTo As String = "" 'Where a delivery receipt should be sent
    Public FileDate As Date 'Date/Time of file as stored on hard drive
    Public MessageNumThisAcc As Short 'Original number of this message within the account it was downloaded for
    Public AttachmentsFolder As String = "" 'Folder to store attachments
    Public RunThisFile As String = "" 'An embedded action
    Private mvarSpamTestsFailed As String = ""

    ''' <summary>
    ''' Builds a System.Net.Mail message from the parsed fields. Every MIME part, including the
    ''' first body part, is added as an attachment.
    ''' </summary>
    Public Function AsMail() As MailMessage
        Dim cReply As New MailMessage
        cReply.Subject = Me.Subject
        ' To_Email falls back to DeliveredTo_Email when the message had no To header.
        Dim vRecip As New MailAddress(ExtractEmail(Me.To_Email), ExtractName(Me.To_Email))
        cReply.To.Add(vRecip)
        cReply.From = New MailAddress(ExtractEmail(Me.From), ExtractName(Me.From))
        If Me.CC.Trim() <> "" Then
            ' MailAddressCollection.Add takes a comma-separated list, so semicolon separators are
            ' turned into commas.
            cReply.CC.Add(Replace(Me.CC, ";", ","))
        End If
        If Me.BCC.Trim() <> "" Then
            cReply.Bcc.Add(Replace(Me.BCC, ";", ","))
        End If
        If Me.ReplyTo.Trim() <> "" Then
            ' Reply-To is passed whole to MailAddress, which throws unless it holds one address it
            ' can parse.
            cReply.ReplyTo = New MailAddress(Me.ReplyTo)
        End If
        If Me.Sender.Trim() <> "" Then
            cReply.Sender = New MailAddress(ExtractEmail(Me.Sender), ExtractName(Me.Sender))
        End If
        cReply.Body = Me.MessageBody.Trim()
        cReply.BodyEncoding = System.Text.Encoding.UTF8
        'Add attachments
        For Each vMimePart As clsMimeType In Me.MimeParts
            Dim vAttachment As Attachment = Attachment.CreateAttachmentFromString(vMimePart.Content, vMimePart.SectionName, System.Text.Encoding.UTF8, vMimePart.ContentType)
            ' A part still in base64 is decoded; other part text is turned into UTF-8 bytes.
            Dim vIOStream As IO.Stream = New IO.MemoryStream(If(vMimePart.Encoding = "base64", cXML.DecodeMime64String(vMimePart.Content), System.Text.Encoding.UTF8.GetBytes(vMimePart.Content)))
            Dim vAttach As New Attachment(vIOStream, vMimePart.Filename, vMimePart.ContentType)
            cReply.Attachments.Add(vAttach)
        Next
        Return cReply
    End Function

    ''' <summary>
    ''' The reverse of AsMail: the addresses and subject become header lines above the body, which
    ''' CreateFromText parses, and each attachment's name is added.
    ''' </summary>
    Public Function PopulateFromMail(cMail As MailMessage) As Boolean
        Dim sbTemp As New StringBuilder
        If cMail.From IsNot Nothing Then sbTemp.Append("From: " & cMail.From.ToString & vbCrLf)
        If cMail.To.Count > 0 Then sbTemp.Append("To: " & cMail.To.ToString & vbCrLf)
        If cMail.CC.Count > 0 Then sbTemp.Append("Cc: " & cMail.CC.ToString & vbCrLf)
        If cMail.Bcc.Count > 0 Then sbTemp.Append("Bcc: " & cMail.Bcc.ToString & vbCrLf)
        If cMail.ReplyToList.Count > 0 Then sbTemp.Append("Reply-To: " & cMail.ReplyToList.ToString & vbCrLf)
        If cMail.Sender IsNot Nothing Then sbTemp.Append("Sender: " & cMail.Sender.ToString & vbCrLf)
        sbTemp.Append("Subject: " & cMail.Subject & vbCrLf & vbCrLf & cMail.Body & vbCrLf)
        CreateFromText(sbTemp.ToString, False)
        For Each vAttachment As Attachment In cMail.Attachments
            AddAttachment(vAttachment.Name)
        Next
        Return True
    End Function

    Public Sub CreateFromText(ByRef strMessage As String, ByVal vHeaderOnly As Boolean)
        Dim iLen As Integer
        Dim aryHeaders() As String
        Dim I As Integer
        Dim vTempHeader As String
        Dim vLabel As String
        Dim vContent As String
        Dim vPrevLabel As String = ""

        ' Any runtime error is logged and execution resumes at the next statement. Parsing is
        ' therefore best effort and can leave fields partly set.
        On Error GoTo ErrorTrap

        ' A POP3 "+OK " status line is removed once, from the start. strMessage is ByRef, so the
        ' caller's string loses it too.
        If strMessage.StartsWith("+OK " & vbCrLf) Then
            strMessage = Replace(strMessage, "+OK " & vbCrLf, "", 1, 1)
        End If

        ' Only the fields and flags reset here are cleared. Subject, addresses, Replied and other
        ' parsed fields keep values from an earlier call when the new message lacks that header.
        AttachedEmailCount = 0
        StrippedBody = ""
        HtmlStrippedBody = ""

        DeleteMimeParts()
        ClearAttachments()

        ' When HeaderOnly is True, MIME parts, attachment names and previews stay cleared.
        HeaderOnly = vHeaderOnly

        m_strReceived = ""

        'Additional headers
        'Content-Length
        'MIME-Version
        XSpamStatus = ""
        XSpamReport = ""

        DomainKey = ""
        mvarRead = False
        mvarTAGS = ""
        HighPriority = False
        m_bHasAttachment = False
        ContentTypeMain = ""

        m_RawMessage = strMessage
        ' Len counts characters, not bytes. Math.Round uses banker's rounding, so both 1536 and
        ' 2560 characters give 2 KB. 512 characters or fewer round to 0 and are lifted to 1.
        m_sSize = Math.Round(Len(strMessage) / 1024) 'Sizes are in KB
        If m_sSize < 1 Then m_sSize = 1

        iLen = InStr(1, strMessage, vbCrLf & vbCrLf)
        If iLen <> 0 Then
            ' InStr is 1-based and points at the first CR of the blank line. For "A: b" & CRLF &
            ' CRLF & "Body", iLen is 5. Left keeps the 4 header characters, and Right keeps 12 - 5
            ' - 3 = 4 body characters, skipping the four line-break characters.
            m_strHeaders = Left(strMessage, iLen - 1)
            m_strMessageBody = Right(strMessage, Len(strMessage) - iLen - 3)
            m_strMessageText = strMessage
        Else
            ' Without a blank line after the headers, nothing is parsed or decoded. The raw text
            ' is still stored, and the cleared fields stay empty.
            cLog.AddAction("Invalid message format", System.Reflection.MethodInfo.GetCurrentMethod)
            Exit Sub
        End If

        aryHeaders = Split(m_strHeaders, vbCrLf)
        For I = 0 To aryHeaders.Length - 1
            vTempHeader = aryHeaders(I)
            'Split into a label and content
            If vTempHeader <> "" Then
                ' A line with no colon gets an empty label and inherits the previous one. This is
                ' how folded continuation lines are attached. With iLen at 0, the whole trimmed
                ' line becomes the content.
                iLen = InStr(1, vTempHeader, ":")
                If iLen <> 0 Then
                    vLabel = LCase(Left(vTempHeader, iLen - 1))
                Else
                    vLabel = ""
                End If
                vContent = Trim(Right(vTempHeader, Len(vTempHeader) - iLen))

                If vLabel = "" Then
                    vLabel = vPrevLabel
                End If

                ' A continuation line that contains a colon gets whatever precedes the colon as
                ' its label. "h=received" is one such case, and it is mapped back to the previous
                ' header.
                If Trim(vLabel) = "h=received" Then vLabel = vPrevLabel 'malformed header some spam emails have

                Select Case vLabel
                    Case "to"
                        ' The parsed To value is stored as "name <address>". The To_Email setter,
                        ' by contrast, stores the plain DecodeMime result.
                        m_To = ExtractName(vContent) & " <" & ExtractEmail(vContent) & ">"
                        mvarEncodedTo_Email = vContent
                        m_strMessageTo = vContent
                    Case "return-path"
                        m_strReturnPath = vContent
                    Case "delivered-to"
                        m_DeliveredTo = DecodeMime(vContent)
                        mvarEncodedDeliveredTo = vContent
                    Case "received"
                        ' Every Received header and its continuation lines are joined into one
                        ' space-separated string, which begins with a space.
                        m_strReceived = m_strReceived & " " & vContent
                    Case "from" 'Don't decode, if no email address, use ExtractName below
                        ' Values holding an encoded word ("=?") are rebuilt as name plus address
                        ' by ExtractName and ExtractEmail. Other values go through DecodeMime.
                        If InStr(vContent, "=?") > 0 Then
                            m_strFrom = ExtractName(vContent) & " <" & ExtractEmail(vContent) & ">"
                        Else
                            m_strFrom = DecodeMime(vContent)
                        End If
                        mvarEncodedFrom = vContent
                    Case "sender"
                        m_strSender = DecodeMime(vContent)
                        mvarEncodedSender = vContent
                    Case "reply-to"
                        m_strReplyTo = DecodeMime(vContent)
                        mvarEncodedReplyTo = vContent
                    Case "to"
                        m_strMessageTo = vContent
                    Case "cc"
                        ' Continuations of Cc, Bcc, DomainKey-Signature and the X-Spam headers are
                        ' joined with no separator. Only Subject and Received add a space.
                        If vPrevLabel = "cc" Then
                            m_strCC = m_strCC & vContent
                        Else
                            m_strCC = vContent
                        End If
                    Case "bcc"
                        If vPrevLabel = "bcc" Then
                            m_strBCC = m_strBCC & vContent
                        Else
                            m_strBCC = vContent
                        End If
                    Case "domainkey-signature"
                        DomainKey = DomainKey & vContent
                    Case "message-id"
                        m_strMessageID = vContent
                    Case "in-reply-to"
                        m_strInReplyTo = vContent
                    Case "user-agent"
                        m_strUserAgent = vContent
                    Case "x-originating-ip"
                        m_strOrigIP = vContent
                    Case "references"
                        m_strReferences = vContent
                    Case "return-receipt-to"
                        ReturnReceiptTo = vContent
                    Case "keywords"
                        m_strKeywords = vContent
                    Case "subject"
                        ' A folded subject is decoded piece by piece and joined with a space. The
                        ' encoded copy is joined as received, without a space.
                        If vPrevLabel = "subject" Then
                            m_strSubject = m_strSubject & " " & DecodeMime(vContent)
                            mvarEncodedSubject = mvarEncodedSubject & vContent
                        Else
                            m_strSubject = DecodeMime(vContent)
                            mvarEncodedSubject = vContent
                        End If
                        m_strSubject = Replace(m_strSubject, vbCrLf, "") 'For when subject split over 3 lines
                    Case "comments"
                        m_strComments = vContent
                    Case "encrypted"
                        m_strEncrypted = vContent
                    Case "date"
                        m_strSendDate = vContent
                        cText.EatCrapFromEnd(m_strSendDate)
                    Case LCase("X-Receive-Date")
                        m_strReceiveDate = vContent
                        cText.EatCrapFromEnd(m_strReceiveDate)
                    Case "content-type"
                        ' Only the first Content-Type line is kept, which is the top-level one;
                        ' its continuation lines are ignored once it is set. Removing semicolons
                        ' keeps the parameters, so "multipart/mixed; boundary=x" becomes
                        ' "multipart/mixed boundary=x".
                        If ContentTypeMain = "" Then
                            ContentTypeMain = Replace(vContent, ";", "")
                        End If
                    Case LCase("X-Message-Read")
                        ' Only a value that Val reads as exactly 1 sets the flag. A value of 0, a
                        ' blank or text all give False. The same rule applies to HighPriority and
                        ' Replied.
                        If Val(vContent) = 1 Then
                            mvarRead = True
                        Else
                            mvarRead = False
                        End If
                    Case LCase("X-Message-Tags")
                        mvarTAGS = Replace(vContent, vbCr, "")
                    Case LCase("X-Message-HighPriority")
                        If Val(vContent) = 1 Then
                            HighPriority = True
                        Else
                            HighPriority = False
                        End If
                    Case LCase("X-Message-Replied")
                        If Val(vContent) = 1 Then
                            Replied = True
                        Else
                            Replied = False
                        End If
                    Case "x-mailer" 'Used to identify spam mailers
                        XMailer = vContent
                    Case "x-spam-status"
                        XSpamStatus = XSpamStatus & vContent
                    Case "x-spam-report"
                        XSpamReport = XSpamReport & vContent
                    Case "x-envelope-to"
                        mvarXEnvelopeTo = vContent
                    Case "x-spam-tests-failed"
                        mvarSpamTestsFailed = vContent
                End Select
                vPrevLabel = vLabel
            End If
        Next

        'Now decode the MIME parts
        If Not HeaderOnly Then
            ' The whole message is decoded as the first part, so the top-level headers act as that
            ' part's header. A single-part message yields one MIME part holding the whole body.
            NewDecodePart(strMessage)
            CreateStrippedBody()
        End If

        Exit Sub
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Sub

    Public Sub AddAttachment(Filename As String)
        If AttachmentNames Is Nothing Then
            mvarAttachmentNames = New Collection
        End If
        mvarAttachmentNames.Add(Filename)
    End Sub

    ''' <summary>
    ''' Checks the parsed Headers but edits only m_RawMessage, so Subject and Headers are unchanged.
    ''' Only the first case-sensitive "Subject: " in the raw text, the header's, gets the prefix.
    ''' </summary>
    Public Sub TagAsSpam()
        'Tags the email as spam
        If InStr(Me.Headers, "Subject: SPAM:") = 0 Then
            m_RawMessage = Replace(m_RawMessage, "Subject: ", "Subject: SPAM: ", 1, 1)
        End If
    End Sub

    Public Sub ReplaceRawMessage(NewRawMessage As String)
        'Replaces the raw message without going through any of the headers - used to remove attachments
        m_RawMessage = NewRawMessage
    End Sub

    ''' <summary>
    ''' Builds the text to save from m_RawMessage, with the client's status headers brought in line
    ''' with Read, Replied, HighPriority and Tags. m_RawMessage itself is not changed.
    ''' </summary>
    Public Function RawMessage() As String
        Dim strTags As String
        Dim strRaw As String
        Dim lngTagLoc As Integer
        Dim lngNextRet As Integer
        Dim sbTemp As StringBuilder
        Dim lngPos As Integer

        On Error GoTo ErrorTrap

        strRaw = m_RawMessage

        If Not Read Then
            ' Both forms are removed so that a header at the very end of the text, with no CRLF
            ' after it, also goes. A header with any value other than 1 is left alone.
            strRaw = strRaw.Replace("X-Message-Read: 1" & vbCrLf, "")
            strRaw = strRaw.Replace("X-Message-Read: 1", "")
        Else
            ' The header is added only when the exact "X-Message-Read: 1" line with its CRLF isn't
            ' already there, so repeated calls don't stack copies.
            If InStr(strRaw, "X-Message-Read: 1" & vbCrLf) = 0 Then
                ' New headers go just before the blank line, as the last header. Left keeps the
                ' headers, then CRLF, the new header and CRLFCRLF are written, and Mid from lngPos
                ' + 4 resumes at the body.
                lngPos = InStr(strRaw, vbCrLf & vbCrLf)
                If lngPos > 0 Then
                    sbTemp = New StringBuilder
                    sbTemp.Append(Left(strRaw, lngPos - 1))
                    sbTemp.Append(vbCrLf)
                    sbTemp.Append("X-Message-Read: 1")
                    sbTemp.Append(vbCrLf & vbCrLf)
                    sbTemp.Append(Mid(strRaw, lngPos + 4))
                    strRaw = sbTemp.ToString
                End If
            End If
        End If
        If Not Replied Then
            strRaw = strRaw.Replace("X-Message-Replied: 1" & vbCrLf, "")
            strRaw = strRaw.Replace("X-Message-Replied: 1", "")
        Else
            If InStr(strRaw, "X-Message-Replied: 1" & vbCrLf) = 0 Then
                lngPos = InStr(strRaw, vbCrLf & vbCrLf)
                If lngPos > 0 Then
                    sbTemp = New StringBuilder
                    sbTemp.Append(Left(strRaw, lngPos - 1))
                    sbTemp.Append(vbCrLf)
                    sbTemp.Append("X-Message-Replied: 1")
                    sbTemp.Append(vbCrLf & vbCrLf)
                    sbTemp.Append(Mid(strRaw, lngPos + 4))
                    strRaw = sbTemp.ToString
                End If
            End If
        End If

        'Add local server receive date
        If InStr(strRaw, "X-Receive-Date") = 0 Then
            lngPos = InStr(strRaw, vbCrLf & vbCrLf)
            If lngPos > 0 Then
                sbTemp = New StringBuilder
                sbTemp.Append(Left(strRaw, lngPos - 1))
                sbTemp.Append(vbCrLf)
                sbTemp.Append("X-Receive-Date: " & Format(Now, "yyyy-MM-dd HH:mm:ss"))
                sbTemp.Append(vbCrLf & vbCrLf)
                sbTemp.Append(Mid(strRaw, lngPos + 4))
                strRaw = sbTemp.ToString
            End If
        End If

        If Not HighPriority Then
            strRaw = strRaw.Replace("X-Message-HighPriority: 1" & vbCrLf, "")
            strRaw = strRaw.Replace("X-Message-HighPriority: 1", "")
        Else
            If InStr(strRaw, "X-Message-HighPriority: 1" & vbCrLf) = 0 Then
                lngPos = InStr(strRaw, vbCrLf & vbCrLf)
                If lngPos > 0 Then
                    sbTemp = New StringBuilder
                    sbTemp.Append(Left(strRaw, lngPos - 1))
                    sbTemp.Append(vbCrLf)
                    sbTemp.Append("X-Message-HighPriority: 1")
                    sbTemp.Append(vbCrLf & vbCrLf)
                    sbTemp.Append(Mid(strRaw, lngPos + 4))
                    strRaw = sbTemp.ToString
                End If
            End If
        End If

        strTags = Me.Tags
        ' Replaces the first X-Message-Tags found anywhere in the text, from its label up to the
        ' next CRLF, with the current tags. The header is written even when Tags is empty.
        lngTagLoc = InStr(strRaw, "X-Message-Tags")
        If lngTagLoc > 0 Then
            lngNextRet = InStr(lngTagLoc, strRaw, vbCrLf)
            sbTemp = New StringBuilder
            sbTemp.Append(Left(strRaw, lngTagLoc - 1))
            sbTemp.Append("X-Message-Tags: " & strTags)
            sbTemp.Append(Mid(strRaw, lngNextRet))
            strRaw = sbTemp.ToString
        Else
            lngPos = InStr(strRaw, vbCrLf & vbCrLf)
            If lngPos > 0 Then
                sbTemp = New StringBuilder
                sbTemp.Append(Left(strRaw, lngPos - 1))
                sbTemp.Append(vbCrLf)
                sbTemp.Append("X-Message-Tags: " & strTags)
                sbTemp.Append(vbCrLf & vbCrLf)
                sbTemp.Append(Mid(strRaw, lngPos + 4))
                strRaw = sbTemp.ToString
            End If
        End If

        Return strRaw
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return strRaw
    End Function

    ''' <summary>
    ''' Deletes from the label through its CRLF, so the next header moves up into its place.
    ''' </summary>
    Public Sub RemoveReceiveDate()
        'Removes an X-Receive-Date header from the raw message header
        Dim lngPos As Integer
        Dim lngEnd As Integer

        lngPos = InStr(m_RawMessage, "X-Receive-Date")
        If lngPos > 0 Then
            lngEnd = InStr(lngPos, m_RawMessage, vbCrLf)
            m_RawMessage = Left(m_RawMessage, lngPos - 1) & Mid(m_RawMessage, lngEnd + 2)
        End If
    End Sub

    ''' <summary>
    ''' Builds two previews from the first part with text. StrippedBody keeps any HTML tags, turns
    ''' line breaks into spaces and converts character codes. HtmlStrippedBody removes line breaks
    ''' outright and strips tags.
    ''' </summary>
    Private Sub CreateStrippedBody()
        On Error GoTo ErrorTrap

        Dim MIMEPartNum As Short
        Dim BodyText As String = ""
        Dim BodyTextType As String = ""

        If Me.MimePartCount > 0 Then
            'Get first message part
            BodyText = Me.MimePart(1).Content
            BodyTextType = Me.MimePart(1).ContentType
            ' A blank first part sends the search on through the later parts. Only these fallback
            ' parts are run through DecodeMime.
            If Trim(BodyText) = "" Then
                'This is a message without a text part
                'Find the first part that has one
                For MIMEPartNum = 2 To Me.MimePartCount
                    BodyText = Me.MimePart(MIMEPartNum).Content
                    BodyTextType = Me.MimePart(MIMEPartNum).ContentType
                    If BodyText <> "" Then
                        BodyText = DecodeMime(BodyText)
                    End If
                    If Trim(BodyText) <> "" Then
                        Exit For
                    End If
                Next MIMEPartNum
            End If
        Else
            ' With no MIME parts, the raw body is used unless it is over 120000 characters, in
            ' which case there is no preview. BodyTextType stays empty on this path, so
            ' HtmlStrippedBody is set to "".
            BodyText = m_strMessageBody
            If Len(BodyText) > 120000 Then BodyText = ""
        End If

        'Found body of message now strip all HTML tags, character codes and blank lines

        If BodyTextType.StartsWith("application/") Then BodyText = ""
        StrippedBody = BodyText
        If Len(StrippedBody) > 0 Then
            StrippedBody = Replace(StrippedBody, vbCrLf, " ")
            StrippedBody = Replace(StrippedBody, vbCr, " ")
            StrippedBody = Replace(StrippedBody, vbLf, " ")
            StrippedBody = cText.RemoveDblSpaces(StrippedBody)
            cHtml.HTMLConstToChar(StrippedBody)
            cHtml.HTMLToChar(StrippedBody)
        End If
        HtmlStrippedBody = BodyText
        ' Only types containing "html" or "text" get the tag-stripped version; all others leave
        ' HtmlStrippedBody empty.
        If Len(HtmlStrippedBody) > 0 And (BodyTextType.ToLower.Contains("html") Or BodyTextType.ToLower.Contains("text")) Then
            HtmlStrippedBody = Replace(HtmlStrippedBody, vbCrLf, "")
            HtmlStrippedBody = Replace(HtmlStrippedBody, vbCr, "")
            HtmlStrippedBody = Replace(HtmlStrippedBody, vbLf, "")
            cHtml.HTMLConstToChar(HtmlStrippedBody)
            cHtml.HTMLToChar(HtmlStrippedBody)
            cHtml.StripHTML(HtmlStrippedBody)
        Else
            HtmlStrippedBody = ""
        End If
        Exit Sub
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Sub

    Private Sub DecodeHeader(ByRef Header As String, ByRef ContentType As String, ByRef ContentEncoding As String, ByRef CharSet As String, ByRef BoundaryString As String, ByRef Format As String)
        'Decode given header returning content type, encoding and boundary string

        On Error GoTo ErrorTrap

        ContentType = ExtractContentType(Header)

        ContentEncoding = ExtractContentEncoding(Header)

        CharSet = ExtractCharSet(Header)

        Format = ExtractFormat(Header)

        ' A part that names an encoding but no type is treated as text/plain.
        If ContentType = "" And ContentEncoding <> "" Then
            ContentType = "text/plain"
        End If
        'Now try and find the boundary string
        BoundaryString = ExtractBoundaryString(Header)

        Exit Sub
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Sub

    Private Function ExtractBoundaryString(ByRef StringToSearch As String) As String
        'This function extracts the string used to delimit Mime sections
        Dim ReturnVal As String = ""
        Dim iLen As Integer
        Dim vChar As String
        Dim vBoundaryString As String = ""

        On Error GoTo ErrorTrap

        ' The match is case-insensitive. One opening quote is skipped, then reading runs to a
        ' closing quote, a CR or the end of the text. Quotes and CR are removed and the result
        ' trimmed, so boundary="b1" followed by CRLF gives b1.
        iLen = InStr(1, StringToSearch, "boundary=", CompareMethod.Text)
        If iLen > 0 Then
            'Get string used to split Mime sections
            iLen = iLen + 9 '"boundary=" is 9 characters
            If Mid(StringToSearch, iLen, 1) = Chr(34) Then
                iLen = iLen + 1
            End If
            Do
                vChar = Mid(StringToSearch, iLen, 1)
                vBoundaryString = vBoundaryString & vChar
                iLen = iLen + 1
            Loop Until vChar = Chr(34) Or vChar = "" Or vChar = vbCr
            vBoundaryString = Replace(vBoundaryString, Chr(34), "")
            vBoundaryString = Replace(vBoundaryString, vbCr, "")
            vBoundaryString = Trim(vBoundaryString)
            ReturnVal = vBoundaryString
        End If

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    Private Function ExtractContentType(StringToSearch As String) As String
        'This function returns Mime content type of part

        Dim ReturnVal As String = ""
        Dim iLen2 As Integer
        Dim vTemp As String

        Dim iLen As Integer
        Dim iSemicolon As Integer
        Dim iEndOfHeader As Integer

        On Error GoTo ErrorTrap

        ' A match at or beyond the header's blank line belongs to the body and returns "". If the
        ' text has no blank line, iEndOfHeader is 0 and any match is rejected.
        iEndOfHeader = InStr(StringToSearch, vbCrLf & vbCrLf)

        ' Takes the first Content-Type. The LF-prefixed search covers headers with no space after
        ' the colon, and a prev-content-type label found later takes precedence.
        iLen = InStr(1, StringToSearch, "content-type: ", CompareMethod.Text)
        If iLen = 0 Then
            'Try once more for odd emails with no space after colon
            iLen = InStr(1, StringToSearch, vbLf & "content-type:", CompareMethod.Text)
        End If
        Dim iLen3 As Integer = InStr(1, StringToSearch, "prev-content-type", CompareMethod.Text)
        If iLen3 > iLen Then
            iLen = iLen3
        End If
        If iLen > iEndOfHeader Then
            'Not found the content-type, that was in the body of the email
            Return ReturnVal
        End If

        If iLen = 0 Then
            'Not found the content-type
            Return ReturnVal
        End If
        'Get Content type
        iLen2 = InStr(iLen, StringToSearch, ":") + 1
        iSemicolon = InStr(iLen2 + 1, StringToSearch, vbCrLf)
        vTemp = LCase(Mid(StringToSearch, iLen2, iSemicolon - iLen2))
        iSemicolon = InStr(vTemp, ";")
        If iSemicolon <> 0 Then
            vTemp = Left(vTemp, iSemicolon - 1)
        End If
        ReturnVal = vTemp.Trim

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    Private Function ExtractContentEncoding(StringToSearch As String) As String
        'This function returns Mime content encoding of part
        Dim ReturnVal As String = ""

        On Error GoTo ErrorTrap

        Dim iLen As Integer
        Dim iLen2 As Integer
        Dim iSemicolon As Integer
        Dim iEndOfHeader As Integer
        Dim vTemp As String

        iEndOfHeader = InStr(StringToSearch, vbCrLf & vbCrLf)
        ' Unlike Content-Type, the last occurrence wins. Quotes are removed, so
        ' "Content-Transfer-Encoding: Base64" gives "base64".
        iLen = InStrRev(StringToSearch, "content-transfer-encoding:", -1, CompareMethod.Text)
        If iLen <= 0 Then Return ReturnVal

        iLen2 = InStr(iLen, StringToSearch, ":") + 1
        iSemicolon = InStr(iLen2 + 1, StringToSearch, vbCrLf)

        If iLen > iEndOfHeader Then
            'Not found the content-transfer-type, that was in the body of the email
            Return ReturnVal
        End If
        If iLen = 0 Then
            'Not found the content-type
            Return ReturnVal
        End If

        vTemp = LCase(Mid(StringToSearch, iLen2, iSemicolon - iLen2))
        iSemicolon = InStr(vTemp, ";")
        If iSemicolon <> 0 Then
            vTemp = Left(vTemp, iSemicolon - 1)
        End If
        ReturnVal = Replace(Trim(vTemp), Chr(34), "")

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    Private Function ExtractCharSet(StringToSearch As String) As String
        'This function returns Mime char set of part
        Dim ReturnVal As String = ""

        On Error GoTo ErrorTrap
        Dim iLen As Integer
        Dim iLen2 As Integer
        Dim iSemicolon As Integer
        Dim iEndOfHeader As Integer
        Dim vTemp As String

        iEndOfHeader = InStr(StringToSearch, vbCrLf & vbCrLf)
        ' The last charset= wins. The value is taken to the end of its line, cut at a semicolon,
        ' lowercased and unquoted, so charset="UTF-8" gives utf-8.
        iLen = InStrRev(StringToSearch, "charset=", -1, CompareMethod.Text)
        If iLen > 0 Then
            iLen2 = InStr(iLen, StringToSearch, "=") + 1
            iSemicolon = InStr(iLen2 + 1, StringToSearch, vbCrLf)
        Else
            Return ReturnVal
        End If
        If iLen > iEndOfHeader Then
            'Not found the charset, that was in the body of the email
            Return ReturnVal
        End If

        If iLen = 0 Then
            'Not found the content-type
            Return ReturnVal
        End If

        vTemp = LCase(Mid(StringToSearch, iLen2, iSemicolon - iLen2))
        iSemicolon = InStr(vTemp, ";")
        If iSemicolon <> 0 Then
            vTemp = Left(vTemp, iSemicolon - 1)
        End If
        ReturnVal = Replace(Trim(vTemp), Chr(34), "")

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    Private Function ExtractFormat(StringToSearch As String) As String
        'This function returns Mime format of part
        Dim ReturnVal As String = ""

        On Error GoTo ErrorTrap
        Dim iLen As Integer
        Dim iLen2 As Integer
        Dim iSemicolon As Integer
        Dim iEndOfHeader As Integer
        Dim vTemp As String

        iEndOfHeader = InStr(StringToSearch, vbCrLf & vbCrLf)
        ' Same rules as ExtractCharSet, applied to format=, so format=flowed gives flowed.
        iLen = InStrRev(StringToSearch, "format=", -1, CompareMethod.Text)
        If iLen > 0 Then
            iLen2 = InStr(iLen, StringToSearch, "=") + 1
            iSemicolon = InStr(iLen2 + 1, StringToSearch, vbCrLf)
        Else
            Return ReturnVal
        End If
        If iLen > iEndOfHeader Then
            'Not found the format, that was in the body of the email
            Return ReturnVal
        End If

        If iLen = 0 Then
            'Not found the content-type
            Return ReturnVal
        End If

        vTemp = LCase(Mid(StringToSearch, iLen2, iSemicolon - iLen2))
        iSemicolon = InStr(vTemp, ";")
        If iSemicolon <> 0 Then
            vTemp = Left(vTemp, iSemicolon - 1)
        End If
        ReturnVal = Replace(Trim(vTemp), Chr(34), "")

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    Private Function ExtractFilename(StringToSearch As String, ContentType As String, ContentEncoding As String) As String
        'Extracts the filename from the header
        Dim ReturnVal As String = ""

        On Error GoTo ErrorTrap

        Dim vTemp As String = ""
        ' "name=" also matches inside "filename=", so whichever of the two comes first is used.
        ' name*1= is tried only when neither appears.
        Dim iLen As Integer = InStr(LCase(StringToSearch), "name=")
        Dim iLen2 As Integer
        Dim iEndOfHeader As Integer
        Dim vChar As String
        Dim iSkip As Short = 5 'Length of "name="
        If iLen = 0 Then
            iLen = InStr(LCase(StringToSearch), "name*1=")
            iSkip = 7 'Length of "name*1="
        End If
        iEndOfHeader = InStr(StringToSearch, vbCrLf & vbCrLf)

        If iLen > iEndOfHeader Then
            'Not found the filename, that was in the body of the email
            Return ReturnVal
        End If

        ' An unnamed HTML part, plain or quoted-printable, gets the name "View email as web
        ' page.html". That makes NewDecodePart list it as an attachment.
        If iLen = 0 Then
            'Filename not in header
            If ContentType = "text/html" Then
                If ContentEncoding = "" Or ContentEncoding = "quoted-printable" Then
                    ReturnVal = "View email as web page.html"
                End If
            End If
            Return ReturnVal
        End If

        iLen = iLen + iSkip

        ' Quote and "=" characters are dropped rather than ending the read. Reading stops at ";",
        ' CR or the end of the text, so name="report.pdf" followed by CRLF gives report.pdf.
        Do
            vChar = Mid(StringToSearch, iLen, 1)

            If vChar = Chr(34) Or vChar = "=" Then
                vChar = ""
            Else
                vTemp = vTemp & vChar
            End If
            iLen = iLen + 1
        Loop Until vChar = ";" Or vChar = vbCr Or vChar = Chr(34) Or iLen > Len(StringToSearch)
        vTemp = Replace(vTemp, Chr(34), "")
        vTemp = Replace(vTemp, vbCr, "")
        vTemp = Replace(vTemp, ";", "")

        vTemp = Replace(vTemp, "Attachment:", "")

        ReturnVal = Trim(vTemp)

        'Make sure that Excel files without an extension end .xlsx
        If StringToSearch.Contains(".xlsx" & Chr(34)) And Not ReturnVal.Contains(".") Then
            ReturnVal = ReturnVal & ".xlsx"
        End If

        Return ReturnVal
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Adds .doc, .jpg or .eml only when the name has no dot and the content type is one of those
    ''' listed.
    ''' </summary>
    Private Function AppendExtension(Filename As String, ContentType As String) As String
        'Adds the file extension if it doesn't already have one
        On Error GoTo ErrorTrap

        If InStr(Filename, ".") = 0 Then
            'No extension
            Select Case ContentType
                Case "text/msword", "application/msword"
                    If cFile.ExtOnly(LCase(Filename)) <> "doc" Then Filename = Filename & ".doc"
                Case "image/jpeg", "image/jpg", "image/pjpeg"
                    If cFile.ExtOnly(LCase(Filename)) <> "jpg" Then Filename = Filename & ".jpg"
                Case "message/rfc822"
                    If cFile.ExtOnly(LCase(Filename)) <> "eml" Then Filename = Filename & ".eml"
            End Select
        End If

        'Clean up the invalid characters
        cFile.CleanString(Filename)

        AppendExtension = Filename

        Exit Function
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Function

    ''' <summary>
    ''' Leaves a non-null, empty collection; AddMimePart adds to it without a null check.
    ''' </summary>
    Public Sub DeleteMimeParts()
        If MimeParts Is Nothing Then
            MimeParts = New Collection
        Else
            MimeParts.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Leaves a non-null, empty collection; NewDecodePart adds names to it without a null check.
    ''' </summary>
    Public Sub ClearAttachments()
        If mvarAttachmentNames IsNot Nothing Then
            mvarAttachmentNames.Clear()
        Else
            mvarAttachmentNames = New Collection
        End If
        HasAttachment = False
    End Sub

    Private Sub AddMimePart(ContentType As String, ByRef Content As String, Filename As String, SectionName As String, Encoding As String, Charset As String, Format As String)
        Dim objMimeType As clsMimeType

        'This function adds a section of MIME text to the message

        On Error GoTo ErrorTrap

        objMimeType = New clsMimeType

        objMimeType.ContentType = ContentType
        objMimeType.Filename = Filename
        objMimeType.SectionName = SectionName
        objMimeType.Encoding = Replace(Encoding, vbCr, "")
        objMimeType.Charset = Charset
        objMimeType.Format = Format
        'Strip trailing vbCrLf
        cText.EatCrapFromEnd(Content)
        objMimeType.Content = Content
        objMimeType.Size = Len(Content)

        Me.MimeParts.Add(objMimeType)

        Exit Sub
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Sub

    Private Sub DecodeMultiPart(ByRef PieceOfText As String, ByRef Boundary As String)
        'This function returns all message parts from the message

        Dim iBoundaryPos As Integer
        Dim iCurrentPos As Integer = 0
        Dim vTemp As String
        Dim I As Short

        'Look for the start of the next MIME part
        iBoundaryPos = InStr(PieceOfText, "--" & Boundary)
        ' Each part goes back through NewDecodePart, so nested multipart sections recurse. All
        ' leaf parts end up flat in MimeParts, in the order they appear.
        Do Until iBoundaryPos <= 0
            ' The part text starts after "--", the boundary and the CRLF that ends the delimiter
            ' line, hence boundary length plus 4. With boundary "b1" found at position 10, "--b1"
            ' fills 10 to 13, the CRLF fills 14 to 15, and the part starts at 16.
            iCurrentPos = iBoundaryPos + Len(Boundary) + 4
            iBoundaryPos = InStr(iCurrentPos, PieceOfText, "--" & Boundary)
            If iCurrentPos > 0 And iBoundaryPos > 0 Then
                I = I + 1
                ' Taking iBoundaryPos - iCurrentPos - 1 characters stops before the LF that
                ' precedes the next delimiter. The CR left at the end is trimmed later by
                ' AddMimePart.
                vTemp = Mid(PieceOfText, iCurrentPos, iBoundaryPos - iCurrentPos - 1)
                NewDecodePart(vTemp)
            ElseIf iCurrentPos > 0 And InStr(iCurrentPos, PieceOfText, "--") = 0 Then
                If Len(PieceOfText) - iCurrentPos > 50 Then
                    vTemp = Mid(PieceOfText, iCurrentPos)
                    NewDecodePart(vTemp)
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Splits a part into header and body. It either recurses into a multipart container or stores
    ''' the part as one MIME part; the container itself is never stored.
    ''' </summary>
    Private Sub NewDecodePart(ByRef PieceOfText As String)
        Dim vFilename As String
        Dim vBoundaryString As String = ""
        Dim vEndOfHeader As Integer
        Dim vSectionHeader As String
        Dim vSectionBody As String
        Dim vContentType As String = ""
        Dim vContentEncoding As String = ""
        Dim vCharset As String = ""
        Dim vFormat As String = ""

        'Now for each section, extract the header and the body
        'Get Section Header
        On Error GoTo ErrorTrap
        vEndOfHeader = InStr(PieceOfText, vbCrLf & vbCrLf)
        ' Left(vEndOfHeader + 3) keeps the header together with its four line-break characters.
        ' The Extract functions need these to find the end of the header; without them, they all
        ' return "".
        vSectionHeader = Left(PieceOfText, vEndOfHeader + 3)
        vSectionBody = Mid(PieceOfText, vEndOfHeader + 4)
        ' A second blank line straight after the header is skipped as well.
        If Left(vSectionBody, 4) = (vbCrLf & vbCrLf) Then vSectionBody = Mid(vSectionBody, 5)
        DecodeHeader(vSectionHeader, vContentType, vContentEncoding, vCharset, vBoundaryString, vFormat)

        If InStr(1, vContentType, "multipart/", CompareMethod.Text) = 1 Then
            'Got a multipart/mixed section
            DecodeMultiPart(vSectionBody, vBoundaryString)
            Exit Sub
        End If

        vFilename = ExtractFilename(vSectionHeader, vContentType, vContentEncoding)

        ' Named parts are stored still in their transfer encoding. Only unnamed parts that are not
        ' message/rfc822 are decoded below.
        If vFilename <> "" Then
            'Since we have a filename, it must be an attached file
            vFilename = AppendExtension(vFilename, vContentType)
            mvarAttachmentNames.Add(vFilename)
            m_bHasAttachment = True
        Else
            If vContentType = "message/rfc822" Then
                'This is a copy of an email that was forwarded to this one
                If vFilename = "" Then
                    ' Forwarded messages without a name get a running number per message:
                    ' "Attached_Msg 1.eml", "Attached_Msg 2.eml". CreateFromText resets the count.
                    AttachedEmailCount = AttachedEmailCount + 1
                    vFilename = "Attached_Msg " & Trim(AttachedEmailCount) & ".eml"
                    mvarAttachmentNames.Add(vFilename)
                    m_bHasAttachment = True
                End If
            Else
                If vContentEncoding = "quoted-printable" Then
                    'Convert any special characters
                    cText.EatCrapFromEnd(vSectionBody)
                    cText.EatCrapFromStart(vSectionBody)
                    ' Soft line breaks ("=" at line end) are removed and LF is dropped. Then the
                    ' escapes are decoded in the part's charset.
                    vSectionBody = Replace(vSectionBody, "=" & vbCrLf, "")
                    vSectionBody = Replace(vSectionBody, "=" & vbCr, "")
                    vSectionBody = Replace(vSectionBody, vbLf, "")
                    vSectionBody = modMailSubs.QuotedPrintableDecode(vSectionBody, vCharset)
                    ' Clearing the encoding marks the stored content as already decoded.
                    vContentEncoding = ""
                ElseIf vContentEncoding = "base64" Then
                    Dim Bytes() As Byte = cXML.DecodeMime64String(vSectionBody)
                    ' The part's charset gives the text; a part without one is read as ASCII.
                    vSectionBody = If(vCharset = "", System.Text.Encoding.ASCII, System.Text.Encoding.GetEncoding(vCharset)).GetString(Bytes)
                    vContentEncoding = ""
                End If
                vSectionBody = cText.RemoveDblSpaces(vSectionBody)
            End If
        End If
        'Add this as a mime part
        AddMimePart(vContentType, vSectionBody, vFilename, "", vContentEncoding, vCharset, vFormat)
        Exit Sub
ErrorTrap:
        cLog.AddAction(Err.Description, System.Reflection.MethodInfo.GetCurrentMethod)
        Resume Next
    End Sub

    ''' <summary>
    ''' A tag matches as a case-insensitive substring, so the filter "work" also matches "homework".
    ''' Entries are not trimmed, so "a, b" looks for " b". Returns False when nothing matches.
    ''' </summary>
    Public Function TagsPresent(TagFilter As String) As Boolean
        'This function returns true if any of the TAGS in TAGFILTER are present in the email
        'TagFilter is a comma-separated list of tags to look for
        'Must return true if TagFilter is ""

        If TagFilter = "" Then
            'No tags requested, return TRUE
            TagsPresent = True
            Exit Function
        End If
        Dim aryFilters() As String
        Dim I As Short

        aryFilters = Split(TagFilter, ",")
        For I = 0 To UBound(aryFilters)
            If aryFilters(I) <> "" Then
                If InStr(1, mvarTAGS, aryFilters(I), vbTextCompare) > 0 Then
                    TagsPresent = True
                    Exit Function
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Each name is followed by " * ", including the last, as in "a.pdf * b.jpg * ". Returns ""
    ''' when the collection was never created.
    ''' </summary>
    Public ReadOnly Property AttachmentFilenames() As String
        'Returns the names of any attachment (including temporary names generated by this code)
        Get
            If mvarAttachmentNames IsNot Nothing Then
                Dim sbTemp As StringBuilder = New StringBuilder
                Dim I As Short
                For I = 1 To mvarAttachmentNames.Count
                    sbTemp.Append(mvarAttachmentNames.Item(I) & " * ")
                Next
                Return sbTemp.ToString
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' A new clsTimezone converts the raw Date header on every call.
    ''' </summary>
    Public ReadOnly Property SendDateInLocalZone As Date
        'Returns the message date and time compensated for time zones
        Get
            Dim c As New clsTimezone
            Return c.ConvertToLocalTimeZone(m_strSendDate)
        End Get
    End Property

    ''' <summary>
    ''' The index is 1-based. The property never returns Nothing: an index past the end or a missing
    ''' collection gives a new, empty clsMimeType.
    ''' </summary>
    Default Public ReadOnly Property MimePart(Index As Short) As clsMimeType
        Get
            If MimeParts Is Nothing Then
                Return New clsMimeType
            Else
                If Index <= MimeParts.Count Then
                    Return MimeParts.Item(Index)
                Else
                    Return New clsMimeType
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 before any parts collection exists.
    ''' </summary>
    Public ReadOnly Property MimePartCount() As Short
        Get
            If MimeParts IsNot Nothing Then
                Return MimeParts.Count
            End If
        End Get
    End Property

    Public Property SpamTestsFailed() As String 'Indicates which tests the email has failed to show how spammy it is
        Get
            Return mvarSpamTestsFailed
        End Get
        Set(Value As String)
            mvarSpamTestsFailed = Value
        End Set
    End Property

    Public Property XEnvelopeTo() As String 'Server that the carrier puts in to show where the receiving email server is located

        Get
            Return mvarXEnvelopeTo
        End Get
        Set(Value As String)
            mvarXEnvelopeTo = Value
        End Set
    End Property

    Public Property Deleted() As Boolean 'Indicates if this message has been marked for deletion
        Get
            Return mvarDeleted
        End Get
        Set(value As Boolean)
            mvarDeleted = value
        End Set
    End Property

    Public Property HasAttachment() As Boolean
        'If true then the message has at least one attachment
        Get
            Return m_bHasAttachment
        End Get
        Set(Value As Boolean)
            m_bHasAttachment = Value
        End Set
    End Property

    Public Property Read() As Boolean
        'If true then message has been read
        Get
            Return mvarRead
        End Get
        Set(Value As Boolean)
            mvarRead = Value
        End Set
    End Property

    Public Property Tags As String
        'Provides a list of tags, separated by commas. Each tag maps to a unique list of accounts via the tags.xml file
        Get
            Return mvarTAGS
        End Get
        Set(Value As String)
            ' Trims, turns a lone "," into "" and drops one leading comma, so ",a,b" becomes
            ' "a,b".
            mvarTAGS = Trim(Value)
            If mvarTAGS = "," Then mvarTAGS = ""
            If Len(mvarTAGS) > 1 And Left(mvarTAGS, 1) = "," Then mvarTAGS = Mid(mvarTAGS, 2)
        End Set
    End Property

    Public Property FromAccountID() As Integer
        Get
            Return m_iFromAccountID
        End Get
        Set(Value As Integer)
            m_iFromAccountID = Value
        End Set
    End Property

    Public Property Colour() As System.Drawing.Color
        'Color to display the the message in in the list
        Get
            Return m_lColour
        End Get
        Set(Value As System.Drawing.Color)
            m_lColour = Value
        End Set
    End Property

    Public Property Size() As Single
        'Returns the size of the MIME email
        Get
            Return m_sSize
        End Get
        Set(Value As Single)
            m_sSize = Value
        End Set
    End Property

    Public ReadOnly Property AttachmentNames() As Collection
        Get
            Return mvarAttachmentNames
        End Get
    End Property

    Public Property Headers() As String
        Get
            Return m_strHeaders
        End Get
        Set(Value As String)
            m_strHeaders = Value
        End Set
    End Property

    Public Property Filename() As String
        'When stored in database, filename is encrypted, switch to upper or lower case depending on whether the email has been read or not to encrypt the value in the database
        Get
            ' Only the returned case depends on Read; the stored value keeps the case it was set
            ' with. "Msg01.eml" reads back as "msg01.eml" when read and "MSG01.EML" when unread.
            If Read Then
                Return LCase(m_strFilename)
            Else
                Return UCase(m_strFilename)
            End If
        End Get
        Set(Value As String)
            m_strFilename = Value
        End Set
    End Property

    Public Property ZipContainer() As String
        'When stored in database, zip file container is encrypted, switch to upper or lower case depending on whether the email has been read or not to encrypt the value in the database
        Get
            ' Same case rule as Filename.
            If Read Then
                Return LCase(m_strZipContainer)
            Else
                Return UCase(m_strZipContainer)
            End If
        End Get
        Set(Value As String)
            m_strZipContainer = Value
        End Set
    End Property

    Public Property Zipped() As Boolean
        'When stored in database, if true the file is zipped
        Get
            Return mvarZipped
        End Get
        Set(Value As Boolean)
            mvarZipped = Value
        End Set
    End Property

    Public Property DestFolder() As String
        'Folder number that the file will be stored as
        Get
            Return m_strDestFolder
        End Get
        Set(Value As String)
            m_strDestFolder = Value
        End Set
    End Property

    Public Property MessageBody() As String
        'Use this to get the text in the body of the email
        Get
            Return m_strMessageBody
        End Get
        Set(Value As String)
            m_strMessageBody = Value
        End Set
    End Property

    Public Property Messagetext() As String
        'Use this to get the entire text of the email
        Get
            Return m_strMessageText
        End Get
        Set(Value As String)
            m_strMessageText = Value
        End Set
    End Property

    Public Property Encrypted() As String
        'Encrypted header, used to store other information that will be available to mail recipients only

        Get
            Return m_strEncrypted
        End Get
        Set(Value As String)
            m_strEncrypted = Value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return m_strComments
        End Get
        Set(Value As String)
            m_strComments = Value
        End Set
    End Property

    Public Property Keywords() As String
        'Keywords as used for selection

        Get
            Return m_strKeywords
        End Get
        Set(Value As String)
            m_strKeywords = Value
        End Set
    End Property

    Public Property References() As String
        'Used in threading email conversations

        Get
            Return m_strReferences
        End Get
        Set(Value As String)
            m_strReferences = Value
        End Set
    End Property

    Public Property InReplyTo() As String
        Get
            Return m_strInReplyTo
        End Get
        Set(Value As String)
            m_strInReplyTo = Value
        End Set
    End Property

    Public Property OrigIP() As String
        'Originating IP address

        Get
            Return m_strOrigIP
        End Get
        Set(Value As String)
            m_strOrigIP = Value
        End Set
    End Property

    Public Property UserAgent() As String
        'Email program

        Get
            Return m_strUserAgent
        End Get
        Set(Value As String)
            m_strUserAgent = Value
        End Set
    End Property

    Public Property To_Email() As String
        'This provides the email address(es) that the email is addressed to, decoded from mime if necessary

        Get
            ' Falls back to Delivered-To when no To value was parsed or set.
            If m_To = "" Then
                Return DeliveredTo_Email
            End If
            Return m_To
        End Get
        Set(Value As String)
            mvarEncodedTo_Email = Value
            'Decodes the email address
            m_To = DecodeMime(Value)
        End Set
    End Property

    Public Property DeliveredTo_Email() As String
        'This provides the email address(es) that the email is delivered to

        Get
            Return m_DeliveredTo
        End Get
        Set(Value As String)
            mvarEncodedDeliveredTo = Value
            'Decodes the email address
            m_DeliveredTo = DecodeMime(Value)
        End Set
    End Property

    Public Property BCC() As String
        'This returns all BCC addresses

        Get
            Return m_strBCC
        End Get
        Set(Value As String)
            m_strBCC = Value
        End Set
    End Property

    Public Property CC() As String
        'This returns all cc addresses

        Get
            Return m_strCC
        End Get
        Set(Value As String)
            m_strCC = Value
        End Set
    End Property

    Public Property Sender() As String
        'This returns the sender address, decoded from mime if necessary

        Get
            Return m_strSender
        End Get
        Set(Value As String)
            mvarEncodedSender = Value
            m_strSender = DecodeMime(Value)
        End Set
    End Property

    Public Property ReplyTo() As String
        'This returns all Reply-To addresses, decoded from mime if necessary

        Get
            Return m_strReplyTo
        End Get
        Set(Value As String)
            mvarEncodedReplyTo = Value
            m_strReplyTo = DecodeMime(Value)
        End Set
    End Property

    Public Property Subject() As String
        'This returns the Subject, decoded from mime if necessary

        Get
            Return m_strSubject
        End Get
        Set(Value As String)
            mvarEncodedSubject = Value
            m_strSubject = DecodeMime(Value)
        End Set
    End Property

    Public Property From() As String
        'This returns all addresses, decoded from mime if necessary

        Get
            Return m_strFrom
        End Get
        Set(Value As String)
            mvarEncodedFrom = Value
            m_strFrom = DecodeMime(Value)
        End Set
    End Property

    Public Property MessageTo() As String
        Get
            Return m_strMessageTo
        End Get
        Set(Value As String)
            m_strMessageTo = Value
        End Set
    End Property

    Public Property MessageID() As String
        'Contains a unique message ID as set when it was created

        Get
            Return m_strMessageID
        End Get
        Set(Value As String)
            m_strMessageID = Value
        End Set
    End Property

    Public Property SendDate() As String
        Get
            Return m_strSendDate
        End Get
        Set(Value As String)
            m_strSendDate = Value
        End Set
    End Property

    Public Property Received() As String
        Get
            Return m_strReceived
        End Get
        Set(Value As String)
            m_strReceived = Value
        End Set
    End Property

    Public Property ReceiveDate() As String
        'Date that email was delivered to the email client
        Get
            Return m_strReceiveDate
        End Get
        Set(Value As String)
            m_strReceiveDate = Value
        End Set
    End Property

    Public Property ReturnPath() As String
        'The return address for the email
        Get
            Return m_strReturnPath
        End Get
        Set(Value As String)
            m_strReturnPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Re-encodes text into the named charset. Encoding.GetEncoding throws for a name it doesn't
    ''' know.
    ''' </summary>
    Private Function DecodeString(ByRef SourceData As String, ByRef CharSet As String) As Byte()
        Dim EncData() As Byte = System.Text.Encoding.Unicode.GetBytes(SourceData)
        Dim NewEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharSet)
        Return System.Text.Encoding.Convert(System.Text.Encoding.Unicode, NewEnc, EncData)
    End Function

    Public ReadOnly Property EncodedSubject() As String
        Get
            Return mvarEncodedSubject
        End Get
    End Property

    Public ReadOnly Property EncodedTo_Email() As String
        Get
            Return mvarEncodedTo_Email
        End Get
    End Property

    Public ReadOnly Property EncodedFrom() As String
        Get
            Return mvarEncodedFrom
        End Get
    End Property

    Public ReadOnly Property EncodedReplyTo() As String
        Get
            Return mvarEncodedReplyTo
        End Get
    End Property

    Public ReadOnly Property EncodedDeliveredTo() As String
        Get
            Return mvarEncodedDeliveredTo
        End Get
    End Property

    Public ReadOnly Property EncodedSender() As String
        Get
            Return mvarEncodedSender
        End Get
    End Property

    Public ReadOnly Property isUnicode() As Boolean
        Get
            Return mvarUnicode
        End Get
    End Property

End Class
