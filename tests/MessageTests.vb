Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Xunit

Public Class MessageTests

    ''' <summary>
    ''' Three parts: quoted-printable iso-8859-1 text, a base64 PDF and an attached message. The
    ''' subject is a Q-encoded word, and the expected body shows that the underscore and the ?= in
    ''' file_name?=3D stay as text.
    ''' </summary>
    Private Shared ReadOnly MultipartText As String = Join({
        "From: Anne Smith <anne@example.test>", "To: Bob <bob@example.test>", "Cc: carl@example.test",
        "Subject: =?iso-8859-1?Q?Caf=E9=20menu?=", "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""b1""", "",
        "--b1", "Content-Type: text/plain; charset=iso-8859-1", "Content-Transfer-Encoding: quoted-printable", "",
        "Gr=FC=DFe aus K=F6ln, file_name?=3D", "--b1", "Content-Type: application/pdf; name=""report.pdf""",
        "Content-Transfer-Encoding: base64", "", "JVBERi0xLjQK", "--b1", "Content-Type: message/rfc822", "",
        "From: dora@example.test", "Subject: inner", "", "inner body", "--b1--", ""}, vbCrLf)

    ''' <summary>
    ''' No MIME headers, with a blank line inside the body.
    ''' </summary>
    Private Shared ReadOnly PlainText As String = "From: Anne <anne@example.test>" & vbCrLf & "To: bob@example.test" & vbCrLf &
        "Subject: hello there" & vbCrLf & vbCrLf & "First line" & vbCrLf & vbCrLf & "Second line" & vbCrLf

    Private Shared Function Parse(Text As String, Optional HeaderOnly As Boolean = False) As clsMessage
        Dim cMessage As New clsMessage
        cMessage.CreateFromText(Text, HeaderOnly)
        Return cMessage
    End Function

    <Fact>
    Public Sub ParsesHeadersPartsAndAttachments()
        Dim cMessage As clsMessage = Parse(MultipartText)
        Assert.Equal("Anne Smith <anne@example.test>", cMessage.From)
        Assert.Equal("Bob <bob@example.test>", cMessage.To_Email)
        Assert.Equal("carl@example.test", cMessage.CC)
        Assert.Equal("Café menu", cMessage.Subject)
        ' Parts are numbered from 1.
        Assert.Equal(3, cMessage.MimePartCount)
        Assert.Equal("text/plain", cMessage.MimePart(1).ContentType)
        Assert.Equal("Grüße aus Köln, file_name?=", cMessage.MimePart(1).Content)
        Assert.Equal("report.pdf", cMessage.MimePart(2).Filename)
        ' The base64 attachment stays encoded in Content.
        Assert.Equal("JVBERi0xLjQK", cMessage.MimePart(2).Content)
        Assert.Equal("message/rfc822", cMessage.MimePart(3).ContentType)
        Assert.StartsWith("From: dora@example.test", cMessage.MimePart(3).Content)
        ' Each name is followed by " * "; the attached message, having no file name, gets
        ' Attached_Msg 1.eml, and the text part is not listed.
        Assert.Equal("report.pdf * Attached_Msg 1.eml * ", cMessage.AttachmentFilenames)
        Assert.True(cMessage.HasAttachment)
        Assert.Equal("Grüße aus Köln, file_name?=", cMessage.StrippedBody)

        ' Header-only parsing still decodes the subject but yields no parts and no attachment
        ' names.
        Dim cHeaders As clsMessage = Parse(MultipartText, True)
        Assert.Equal("Café menu", cHeaders.Subject)
        Assert.Equal(0, cHeaders.MimePartCount)
        Assert.Equal("", cHeaders.AttachmentFilenames)
    End Sub

    <Fact>
    Public Sub StripsAnHtmlBodyAfterDecodingIt()
        Dim cMessage As clsMessage = Parse("From: a@example.test" & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf &
            Convert.ToBase64String(Encoding.UTF8.GetBytes("<p>Café &amp; chips</p>" & vbCrLf & "<p>&#35;5</p>")) & vbCrLf)
        ' StrippedBody decodes the base64 and the entities but keeps the tags, joining the two
        ' lines with one space; HtmlStrippedBody drops the tags and leaves nothing where that line
        ' break was.
        Assert.Equal("<p>Café & chips</p> <p>#5</p>", cMessage.StrippedBody)
        Assert.Equal("Café & chips#5", cMessage.HtmlStrippedBody)
    End Sub

    <Fact>
    Public Sub StatusHeadersAreWrittenOnceAndReadBack()
        Dim cMessage As clsMessage = Parse(PlainText)
        cMessage.Read = True
        cMessage.Replied = True
        cMessage.HighPriority = True
        cMessage.Tags = ",work,home"
        ' RawMessage writes each set flag as a header with value 1, drops the leading comma of the
        ' tags, and adds X-Receive-Date.
        Dim Raw As String = cMessage.RawMessage()
        Dim Headers As String = Raw.Substring(0, Raw.IndexOf(vbCrLf & vbCrLf))
        For Each Header As String In {"X-Message-Read: 1", "X-Message-Replied: 1", "X-Message-HighPriority: 1", "X-Message-Tags: work,home", "X-Receive-Date: "}
            Assert.Contains(vbCrLf & Header, Headers)
        Next
        ' Writing the raw text back and asking again must give the same text, so status headers
        ' are never added twice.
        cMessage.ReplaceRawMessage(Raw)
        Assert.Equal(Raw, cMessage.RawMessage())

        Dim cRead As clsMessage = Parse(Raw)
        Assert.True(cRead.Read AndAlso cRead.Replied AndAlso cRead.HighPriority)
        Assert.Equal("work,home", cRead.Tags)
        ' One matching tag out of the list is enough.
        Assert.True(cRead.TagsPresent("play,home"))
        Assert.False(cRead.TagsPresent("play"))

        cRead.Read = False
        cRead.Replied = False
        cRead.HighPriority = False
        cRead.Tags = ""
        Raw = cRead.RawMessage()
        ' Cleared flags remove their headers, but empty tags still leave an X-Message-Tags header
        ' with no value.
        Assert.DoesNotContain("X-Message-Read", Raw)
        Assert.DoesNotContain("X-Message-Replied", Raw)
        Assert.DoesNotContain("X-Message-HighPriority", Raw)
        Assert.Contains("X-Message-Tags: " & vbCrLf, Raw)
    End Sub

    <Fact>
    Public Sub TagsSpamAndRemovesTheReceiveDate()
        Dim cMessage As clsMessage = Parse("X-Receive-Date: 2001-01-01 00:00:00" & vbCrLf & PlainText)
        ' TagAsSpam prefixes the subject and leaves X-Receive-Date alone; only RemoveReceiveDate
        ' takes it out.
        cMessage.TagAsSpam()
        Assert.Contains("Subject: SPAM: hello there", cMessage.RawMessage())
        Assert.Contains("2001-01-01", cMessage.RawMessage())
        cMessage.RemoveReceiveDate()
        Assert.DoesNotContain("2001-01-01", cMessage.RawMessage())
    End Sub

    <Fact>
    Public Sub SavesAndReadsMessageFilesAndZipEntries()
        ' A folder name with a space and mixed case; the saved file is then reached through names
        ' in other case.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "AlveLix Mixed-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim cMessage As clsMessage = Parse(PlainText)
        cMessage.Filename = Path.Combine(Folder, "Msg01.eml")
        SaveMessage(cMessage)
        Dim Unread As String = Path.Combine(Folder, "MSG01.EML")
        ' The test expects the saved file under the upper-case spelling of its name.
        Assert.True(File.Exists(Unread))
        Assert.Equal("hello there", ReadFullMessage(cMessage.Filename).Subject)

        Dim cFull As clsMessage = ReadFullMessage(Unread)
        Assert.Equal("hello there", cFull.Subject)
        Assert.StartsWith("First line", cFull.MessageBody)
        Assert.Equal(1, cFull.MimePartCount)
        Dim cHeaders As clsMessage = ReadMessageHeader(Unread)
        Assert.Equal("Anne <anne@example.test>", cHeaders.From)
        Assert.Equal("hello there", cHeaders.Subject)
        Assert.Equal(0, cHeaders.MimePartCount)

        cFull.Read = True
        SaveMessage(cFull)
        ' Saving again after setting Read must leave one file, not a second spelling beside the
        ' first.
        Assert.Single(Directory.GetFiles(Folder))
        Assert.Equal("hello there", ReadMessageHeader(cFull.Filename).Subject)
        Assert.True(ReadFullMessage(Unread).Read)
        ' A missing file gives an empty message rather than an exception.
        Assert.Equal("", ReadFullMessage(Path.Combine(Folder, "missing.eml")).Subject)

        Using cZip As ZipArchive = ZipFile.Open(Path.Combine(Folder, "Archive.zip"), ZipArchiveMode.Create)
            Using cWriter As New StreamWriter(cZip.CreateEntry("zipped.eml").Open())
                cWriter.Write(MultipartText)
            End Using
        End Using
        ' The zip sits in Folder, not under elsewhere, yet its entry is read, and ZipContainer is
        ' expected to hold the bare name upper-cased.
        Dim cZipped As clsMessage = ReadFullMessage(Path.Combine(Folder, "zipped.eml"), "elsewhere/Archive.zip")
        Assert.True(cZipped.Zipped)
        Assert.Equal("ARCHIVE.ZIP", cZipped.ZipContainer)
        Assert.Equal(3, cZipped.MimePartCount)
        ' A bare container name works too, and header-only reading again gives no parts.
        Dim cZippedHeaders As clsMessage = ReadMessageHeader(Path.Combine(Folder, "zipped.eml"), "Archive.zip")
        Assert.Equal("Café menu", cZippedHeaders.Subject)
        Assert.Equal(0, cZippedHeaders.MimePartCount)
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ConvertsToSystemNetMail()
        ' From splits into address and display name; each of the three MIME parts becomes an
        ' attachment, the text part first, and the PDF's base64 is decoded into its stream.
        Dim cMail As Net.Mail.MailMessage = Parse(MultipartText).AsMail()
        Assert.Equal("Café menu", cMail.Subject)
        Assert.Equal("anne@example.test", cMail.From.Address)
        Assert.Equal("Anne Smith", cMail.From.DisplayName)
        Assert.Equal("bob@example.test", Assert.Single(cMail.To).Address)
        Assert.Equal("carl@example.test", Assert.Single(cMail.CC).Address)
        Assert.Equal(3, cMail.Attachments.Count)
        Assert.Equal("report.pdf", cMail.Attachments(1).Name)
        Assert.Equal("%PDF-1.4" & vbLf, New StreamReader(cMail.Attachments(1).ContentStream).ReadToEnd())
    End Sub

    <Fact>
    Public Sub PopulatesFromSystemNetMail()
        ' The From and Cc lines replace those of PlainText, of which only the text from To: onward
        ' is kept.
        Dim cOriginal As clsMessage = Parse("From: Anne Smith <anne@example.test>" & vbCrLf & "Cc: carl@example.test" & vbCrLf &
            "Content-Type: text/plain" & vbCrLf & PlainText.Substring(PlainText.IndexOf("To:")))
        Dim cMail As Net.Mail.MailMessage = cOriginal.AsMail()
        Dim cMessage As New clsMessage
        ' The MailMessage made by AsMail must refill a new clsMessage with the same addresses,
        ' subject, body and attachment count, and RawMessage must then hold the Subject and Cc
        ' headers.
        Assert.True(cMessage.PopulateFromMail(cMail))
        Assert.Equal("hello there", cMessage.Subject)
        Assert.Equal("anne@example.test", ExtractEmail(cMessage.From))
        Assert.Equal("Anne Smith", ExtractName(cMessage.From))
        Assert.Equal(cOriginal.To_Email, cMessage.To_Email)
        Assert.Equal("carl@example.test", cMessage.CC)
        Assert.Equal(cOriginal.MessageBody.Trim(), cMessage.MessageBody.Trim())
        Assert.Equal(cMail.Attachments.Count, cMessage.AttachmentNames.Count)
        Assert.Contains("Subject: hello there" & vbCrLf, cMessage.RawMessage())
        Assert.Contains("Cc: carl@example.test" & vbCrLf, cMessage.RawMessage())
    End Sub

    <Fact>
    Public Sub AddressAndMimeHelpers()
        ' ExtractEmail lower-cases the address and drops spaces and a trailing comment;
        ' ExtractName unquotes the name and gives the whole text when there is none; ExtractDomain
        ' gives its input back when there is no @.
        Assert.Equal("anne@example.test", ExtractEmail("Anne <Anne@Example.TEST>"))
        Assert.Equal("anne@example.test", ExtractEmail("anne @example.test (Anne)"))
        Assert.Equal("Anne Smith", ExtractName("""Anne Smith"" <anne@example.test>"))
        Assert.Equal("<anne@example.test>", ExtractName("<anne@example.test>"))
        Assert.Equal("example.test", ExtractDomain("Anne <anne@example.test>"))
        Assert.Equal("nobody", ExtractDomain("nobody"))

        ' MimeEncoding gives the encoding letter upper-cased, or empty text when there is no
        ' encoded word.
        Assert.Equal("B", MimeEncoding("Re: =?utf-8?b?SGk=?="))
        Assert.Equal("", MimeEncoding("plain"))
        ' Encoded words in different charsets are decoded and joined; the space in the result
        ' comes from inside the second word, not from the gap between them.
        Assert.Equal("Café menu", DecodeMime("=?iso-8859-1?q?Caf=E9?= =?utf-8?B?IG1lbnU=?="))
        ' The test expects this text back unchanged.
        Assert.Equal("Re: =?utf-8?q?x?=", DecodeMime("Re: =?utf-8?q?x?="))
        ' In a Q-encoded word an underscore stands for a space.
        Assert.Equal("Grüße aus Köln", DecodeMime("=?utf-8?q?Gr=C3=BC=C3=9Fe_aus_K=C3=B6ln?="))
        Assert.Equal("Köln", QuotedPrintableDecode("K=F6ln", "iso-8859-1"))
    End Sub

    <Fact>
    Public Sub ConvertsSendDatesToTheLocalZone()
        Dim Offset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Now)
        ' The bias is the local offset as sign, hours and minutes with no colon, such as +0100.
        Assert.Equal(DateTimeOffset.Now.ToString("zzz").Replace(":", ""), New clsTimezone().GetTimezoneBias())
        Dim cMessage As clsMessage = Parse("Date: Tue, 15 Dec 2026 10:00:00 +0100" & vbCrLf & PlainText)
        ' 10:00 at +0100 is 09:00 UTC; the expected local time adds the zone offset as it is now,
        ' not as it was on the message's date.
        Assert.Equal(New Date(2026, 12, 15, 9, 0, 0) + Offset, cMessage.SendDateInLocalZone)
        cMessage = Parse("Date: Mon, 14 Dec 2026 22:30:00 -0500 (EST)" & vbCrLf & PlainText)
        ' 22:30 at -0500 is 03:30 UTC the next day; the trailing (EST) comment is ignored.
        Assert.Equal(New Date(2026, 12, 15, 3, 30, 0) + Offset, cMessage.SendDateInLocalZone)
        cMessage = Parse("Date: Mon, 14 Dec 2026 22:30:00 -0330" & vbCrLf & PlainText)
        ' A half-hour zone: 22:30 at -0330 is 02:00 UTC the next day.
        Assert.Equal(New Date(2026, 12, 15, 2, 0, 0) + Offset, cMessage.SendDateInLocalZone)
        cMessage = Parse("Date: Tue, 15 Dec 2026 10:00:00 GMT" & vbCrLf & PlainText)
        ' The name GMT counts as offset zero.
        Assert.Equal(New Date(2026, 12, 15, 10, 0, 0) + Offset, cMessage.SendDateInLocalZone)
    End Sub

    <Fact>
    Public Sub MailUsersGiveAddressesUntilCleared()
        Dim cSender As New clsSender("anne@example.test", "Anne")
        ' A sender with a name gives the name quoted before the address in angle brackets; a
        ' recipient without one gives the bare address.
        Assert.Equal("""Anne"" <anne@example.test>", cSender.MailAddress().ToString())
        Dim cRecipient As New clsRecipient("bob@example.test")
        Assert.Equal("bob@example.test", cRecipient.MailAddress().ToString())
        ' After Clear, MailAddress throws a plain Exception.
        cRecipient.Clear()
        Assert.Throws(Of Exception)(Function() cRecipient.MailAddress())
    End Sub

End Class
