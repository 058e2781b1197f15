Imports System.IO
Imports System.Text
Imports System.Reflection
Imports LibLorbeto
Imports LibLorbetoWin
Imports LibLorbetoWin.Globals

Public Module modLoadSaveMsg
    Private Const Modulename As String = "modLoadSaveMsg"

    Public Function ReadMessageHeader(ByVal MessageFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     23 MARCH 2007
        ReadMessageHeader = ReadMessage(MessageFilename, True, "")

    End Function

    Public Function ReadMessageHeader(ByVal MessageFilename As String, ByVal FromZipFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     23 MARCH 2007
        ReadMessageHeader = ReadMessage(MessageFilename, True, FromZipFilename)

    End Function

    Public Function ReadFullMessage(ByVal MessageFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     23 MARCH 2007
        ReadFullMessage = ReadMessage(MessageFilename, False, "")

    End Function

    Public Function ReadFullMessage(ByVal MessageFilename As String, ByVal FromZipFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     23 MARCH 2007
        ReadFullMessage = ReadMessage(MessageFilename, False, FromZipFilename)

    End Function

    ''' <summary>
    ''' An empty zip name means a plain message file; any other value reads the message as an entry
    ''' in that zip.
    ''' </summary>
    Private Function ReadMessage(ByVal MessageFilename As String, ByVal HeaderOnly As Boolean, _
        ByVal FromZipFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     25 JUNE 2006            PUBLIC - CORE
        'OK - TESTED 162300  14 JAN 2005

        If FromZipFilename = "" Then
            Return ReadFromEML(MessageFilename, HeaderOnly)
        Else
            Return ReadFromZip(MessageFilename, HeaderOnly, FromZipFilename)
        End If

    End Function

    Private Function ReadFromZip(ByVal MessageFilename As String, ByVal HeaderOnly As Boolean, _
            ByVal FromZipFilename As String) As clsMessage

        ' STYLE:    ANALYSED OK     09 MARCH 2007
        Dim cUnzip As New clsUnzipToString
        Dim CurrentMessage As clsMessage

        ' This must come before MessageFilename is cut to a bare name, since the zip is looked up
        ' in the message's folder. Only the file name part of FromZipFilename is used.
        FromZipFilename = Path.Combine(cFile.PathOnly(MessageFilename), cFile.FileOnly(FromZipFilename))
        MessageFilename = cFile.FileOnly(MessageFilename)

        Dim ReturnString As String = _
            cUnzip.UnzipToString( _
            FromZipFilename, _
            cFile.FileOnly(MessageFilename))

        ' There is no Try here, so unzip errors reach the caller. Size, Filename and the dates are
        ' not set on this path.
        CurrentMessage = New clsMessage
        CurrentMessage.CreateFromText(ReturnString, HeaderOnly)
        CurrentMessage.Zipped = True
        CurrentMessage.ZipContainer = cFile.FileOnly(FromZipFilename)

        Return CurrentMessage

    End Function

    ''' <summary>
    ''' A missing file returns an empty clsMessage, not Nothing. Errors are logged, and the partly
    ''' filled message is still returned.
    ''' </summary>
    Private Function ReadFromEML(ByVal MessageFilename As String, ByVal HeaderOnly As Boolean) As clsMessage

        ' STYLE:    ANALYSED OK     25 JUNE 2006
        Dim LastByte As Integer
        Dim EndHeaders As Integer
        Dim fsinput As StreamReader
        Dim EmailSize As Long
        Dim strInput As String
        Dim ReturnString As New StringBuilder
        Dim CurrentMessage As New clsMessage

        Try

            If Not cFile.FileExists(MessageFilename) Then Return CurrentMessage

            Dim blnIsUnicode As Boolean = cFile.IsUnicodeFile(MessageFilename)

            ' The size comes from the whole file, even when only the headers are read.
            EmailSize = cFile.Filesize(MessageFilename)

            ' Decided that this was better than the slurping of the file in one go, as
            ' there might be several messages together, thereby upping the memory usage to
            ' 20+ megabyte, and we would have to parse each one separately anyway
            fsinput = New System.IO.StreamReader(cFile.OpenRead(MessageFilename), System.Text.Encoding.UTF8)

            If HeaderOnly Then

                ' Just read in line by line to get the headers
                Do

                    Dim inputstring As String

                    inputstring = fsinput.ReadLine()

                    If inputstring Is Nothing Then Exit Do

                    ReturnString.Append(inputstring & vbCrLf)

                    If inputstring = "" Then EndHeaders += 1

                Loop Until EndHeaders = 2

                strInput = ReturnString.ToString()

                ' LastByte is the text length, so the else branch below runs only when nothing was
                ' read.
                LastByte = strInput.Length

            Else

                ' Swallow the entire file
                ReturnString.Append(fsinput.ReadToEnd())
                strInput = ReturnString.ToString()
                LastByte = InStr(strInput, vbCrLf & vbCrLf, CompareMethod.Binary)

            End If

            fsinput.Close()

            If HeaderOnly Then
                ' If header only, some items could not be transmitted properly because we were only interested 
                ' in the header. Therefore I put the body of the message as a single full stop on the first
                ' text line. Make sure it is, though.

                If LastByte > 0 Then

                    ' A blank line and a single space are added as the body, so CreateFromText
                    ' always finds a header/body split.
                    strInput = strInput & vbCrLf & vbCrLf & " "
                Else

                    ' I thought originally that the message body would be tagged on the end, making two newlines
                    ' before the body, however, this did not work with some desktop software, so had to surround
                    ' with <code> tags.

                    ' 05-05-2012.       Because I am now searching the entire message to find the body, which
                    '                   is the correct way, I am now going to add a row onto the end here.
                    If InStr(strInput, vbCrLf, CompareMethod.Binary) = 0 Then
                        ' Text with no CRLF at all is taken as LF-only and converted to CRLF
                        ' before the same body is added.
                        strInput = Replace(strInput, vbLf, vbCrLf)
                    End If

                    strInput = strInput & vbCrLf & vbCrLf & " "

                End If

            End If

            CurrentMessage.CreateFromText(strInput, HeaderOnly)
            CurrentMessage.Filename = MessageFilename

            ' When the headers give no receive date, the file's date is used in yyyy-MM-dd
            ' HH:mm:ss form.
            If CurrentMessage.ReceiveDate = "" Then
                CurrentMessage.ReceiveDate = Format(cFile.FileDate(MessageFilename), "yyyy-MM-dd HH:mm:ss")
            End If

            ' Math.Round rounds halves to even: 1536 bytes gives 1.5, which becomes 2; 2560 bytes
            ' gives 2.5, which becomes 2; 400 bytes gives 0, which the next line raises to 1.
            CurrentMessage.Size = CSng(Math.Round(EmailSize / 1024, 0))

            ' Must be at least 1Kb
            If CurrentMessage.Size = 0 Then CurrentMessage.Size = 1
            CurrentMessage.FileDate = cFile.FileDate(MessageFilename)

        Catch ex As Exception

            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
            If fsinput IsNot Nothing Then fsinput.Close()

        End Try

        Return CurrentMessage

    End Function

    ''' <summary>
    ''' Returns False when the file could not be written or erased; the error is logged.
    ''' </summary>
    Public Function SaveMessage(ByVal cMessage As clsMessage) As Boolean

        ' STYLE:    ANALYSED OK     25 JUNE 2006
        Dim sClosePath As String
        Dim strFileContents As String = ""

        Try

            ' Change filename to all lower
            sClosePath = cMessage.Filename
            If cMessage.Read Then
                sClosePath = Path.Combine(cFile.PathOnly(cMessage.Filename), _
                    cFile.FileOnly(cMessage.Filename).ToLower())
            Else
                sClosePath = Path.Combine(cFile.PathOnly(cMessage.Filename), _
                        cFile.FileOnly(cMessage.Filename).ToUpper())
            End If

            strFileContents = cMessage.RawMessage()

            ' An empty raw message erases the file instead of writing an empty one.
            If strFileContents.Length > 0 Then
                cLog.AddAction("Writing message to " & sClosePath)
                cFile.WriteUnicodeForced(sClosePath, strFileContents)
            Else
                cFile.EraseFile(sClosePath)
            End If
            SaveMessage = True

        Catch ex As Exception

            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function


End Module
