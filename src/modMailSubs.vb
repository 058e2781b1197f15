Imports System.Text
Imports LibLorbeto
Imports LibLorbetoWin
Imports LibLorbetoWin.Globals
Imports System.Text.RegularExpressions
Imports System.Reflection

Public Module modMailSubs

    ''' <summary>
    ''' Shared state: MimeEncoding, DecodeMime and QuotedPrintableDecode set this, and
    ''' HexDecoderEvaluator reads it.
    ''' </summary>
    Private charSet As String = ""

    ' Gets the email address from a display name address, so <dude@whoever.com> becomes dude@whoever.com
    Public Function ExtractEmail(ByVal FullString As String) As String

        ' STYLE:    ANALYSED OK     11 JANUARY 2010
        On Error GoTo ErrorTrap

        ExtractEmail = ""

        If Trim(FullString) = "" Then

            ExtractEmail = ""
            Exit Function

        End If

        ' The last "<" is used, unlike ExtractName, which uses the first.
        Dim intOpenPos As Int16 = InStrRev(FullString, "<", , CompareMethod.Binary)

        If intOpenPos Then

            Dim workstring As String = Trim(Mid(FullString, intOpenPos + 1))
            workstring = Replace(workstring, ">", "")
            ExtractEmail = workstring

        Else

            ExtractEmail = FullString

        End If

        If ExtractEmail <> "" Then
            ExtractEmail = Replace(ExtractEmail, " @", "@")
            ExtractEmail = Replace(ExtractEmail, "@ ", "@")
            If InStr(ExtractEmail, " ", CompareMethod.Binary) > 0 Then
                ExtractEmail = Left(ExtractEmail, InStr(ExtractEmail, " ", CompareMethod.Binary) - 1)
            End If
            ExtractEmail = Replace(ExtractEmail, """", "")
            ' Lowercased after decoding, so that base64 in an encoded word keeps its case.
            ExtractEmail = LCase(DecodeMime(ExtractEmail))
        End If

        Exit Function

ErrorTrap:

        cLog.AddAction(Err.Description, MethodBase.GetCurrentMethod)
        Resume Next

    End Function

    ' Gets the name from a full name address, so "My Computer" <dude@domain.com> becomes "My Computer"
    Public Function ExtractName(ByVal FullString As String) As String

        On Error GoTo ErrorTrap

        ' A "<" at position 1 has no name before it, so the whole string is kept.
        Dim intOpenPos As Int16 = InStr(FullString, "<", CompareMethod.Binary)

        If intOpenPos > 1 Then

            Dim workstring As String = Trim(Left(FullString, intOpenPos - 1))
            ExtractName = workstring

        Else

            ExtractName = FullString

        End If

        ' Every quote and apostrophe is removed, including those inside a name.
        ExtractName = Replace(ExtractName, """", "")
        ExtractName = Replace(ExtractName, "'", "")

        If ExtractName Is Nothing Then

            ExtractName = ""

        Else

            ExtractName = DecodeMime(ExtractName)

        End If

        Exit Function

ErrorTrap:

        cLog.AddAction(Err.Description, MethodBase.GetCurrentMethod)
        Resume Next

    End Function

    ' Gets the domain from the email address, so dude@whoever.com becomes whoever.com
    ' Should also be able to handle <dude@whoever.com> but that could also upset it
    Public Function ExtractDomain(ByVal EmailAddress As String) As String

        Dim WorkString As String
        WorkString = ExtractEmail(EmailAddress)
        ' With no "@", this returns the original input, not the cleaned address.
        If InStr(WorkString, "@", CompareMethod.Binary) Then
            ExtractDomain = Trim(Mid(WorkString, InStr(WorkString, "@", CompareMethod.Binary) + 1))
        Else
            ExtractDomain = EmailAddress
        End If

    End Function

    ''' <summary>
    ''' Returns "Q" or "B" for the first encoded word, or "" if there is none. It also sets charSet.
    ''' </summary>
    Public Function MimeEncoding(ByVal MimeString As String) As String

        ' STYLE:    ANALYSED OK     25 JUNE 2006

        '=?us-ascii?q?Connecting+to+your+DVD+player+using+a+LAN?=
        ' option explicit will nto allow me fo have a string inside the function with the same name
        ' as the function

        Dim r As Match = Regex.Match(MimeString, "=\?(?<charset>.*?)\?(?<encoding>[qQbB])\?(?<value>.*?)\?=")

        If r.Success Then

            charSet = r.Groups("charset").Value
            Return r.Groups("encoding").Value.ToUpper()

        Else

            Return ""

        End If

    End Function

    Public Function DecodeMime(ByVal MimeString As String) As String

        ' STYLE:    ANALYSED OK     25 JUNE 2006

        '=?us-ascii?q?Connecting+to+your+DVD+player+using+a+LAN?=
        Dim workstring As String = MimeString
        Dim decResult As String = ""

        ' Each pass removes the matched length from the front and trims. Encoded words separated
        ' only by spaces therefore join: "=?utf-8?q?a?= =?utf-8?q?b?=" gives "ab". Any leftover
        ' that is not an encoded word makes the whole input come back undecoded.
        While workstring.Length > 0
            Dim r As Match = Regex.Match(workstring, "=\?(?<charset>.*?)\?(?<encoding>[qQbB])\?(?<value>.*?)\?=")

            If r.Success Then
                charSet = r.Groups("charset").Value
                Dim encoding As String = r.Groups("encoding").Value.ToUpper()
                Dim value As String = r.Groups("value").Value
                If encoding.ToLower().Equals("b") Then

                    ' A B-encoded word with an empty charset adds nothing to the result.
                    If charSet <> "" Then

                        'base64_decode the value and return it
                        Dim bytes() As Byte = Convert.FromBase64String(value)
                        ' GetEncoding throws for an unknown charset name; nothing here catches it.
                        decResult = decResult & System.Text.Encoding.GetEncoding(charSet).GetString(bytes)

                    End If

                ElseIf encoding.ToLower().Equals("q") Then
                    ' An underscore stands for a space in an encoded word; the rest is decoded as
                    ' quoted-printable in the word's charset.
                    decResult = decResult & QuotedPrintableDecode(Replace(value, "_", " "), charSet)
                Else

                    ' was not a valid multipart email header.  go ahead and just return
                    ' the whole string
                    Return MimeString

                End If

                'shorten the string by the length of the Regex match, so we won't be stuck in an 
                'endless loop if something goes wrong
                workstring = workstring.Substring(r.Length)
                workstring = workstring.Trim()

            Else
                ' impossible to tell what are encoded words & what are regular words, simply
                ' don't try to decode & just return the whole thing
                Return MimeString
            End If
        End While

        Return decResult

    End Function

    ''' <summary>
    ''' Decodes the =XX escapes in the given charset, us-ascii unless one is given; when that is
    ''' empty, the =XX escapes stay as they are.
    ''' </summary>
    Public Function QuotedPrintableDecode(ByVal strContent As String, Optional ByVal strCharSet As String = "us-ascii") As String

        'This function decodes a quoted printable string
        charSet = strCharSet
        Dim dc As MatchEvaluator = New MatchEvaluator(AddressOf HexDecoderEvaluator)
        Dim rx As Regex = New Regex("(\=([0-9A-F][0-9A-F]))+", RegexOptions.IgnoreCase)
        strContent = Replace(strContent, "=E2=80=99", "'")
        strContent = Replace(strContent, "=C2=A0", " ")
        Return rx.Replace(strContent, dc)

    End Function

    Private Function HexDecoderEvaluator(ByVal m As Match) As String

        ' STYLE:    ANALYSED OK     25 JUNE 2006
        Dim strValue As String = m.Value

        Try

            If charSet <> "" Then

                ' The bytes of a whole run of =XX escapes are decoded together, so a multibyte
                ' character comes out whole.
                Dim bytes(m.Groups(2).Captures.Count - 1) As Byte
                For i As Integer = 0 To bytes.Length - 1
                    bytes(i) = Convert.ToByte(m.Groups(2).Captures(i).Value, 16)
                Next
                strValue = System.Text.Encoding.GetEncoding(charSet).GetString(bytes)

            End If

        Catch ex As Exception

            ' On failure the original "=XX" text is kept.
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

        Return strValue

    End Function

End Module
