''' <summary>
''' Converts between UTC offsets and local time for mail date headers. GetTimezoneBias formats the
''' local offset as "+hhmm" or "-hhmm", and ConvertToLocalTimeZone removes a header date's own
''' offset to reach UTC, then adds the local one.
''' </summary>
Public Class clsTimezone

    Public Function GetTimezoneBias() As String
        'Bias from UTC
        Dim TimeBias As String
        Dim tsOffset As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Now)

        ' An offset of -3:30 gives Hours -3 and Minutes -30, so "-03" and "30" make "-0330"; a
        ' positive offset gets "+" added below.
        TimeBias = Format(tsOffset.Hours, "00") & Format(Math.Abs(tsOffset.Minutes), "00")
        If Left(TimeBias, 1) <> "-" Then TimeBias = "+" & TimeBias
        GetTimezoneBias = TimeBias

    End Function

    Public Function ConvertToLocalTimeZone(ByVal DateString As String) As Date

        Dim ibrackets As Long = InStr(DateString, "(")
        If ibrackets > 0 Then
            DateString = Left(DateString, ibrackets - 1)
        End If
        ' The offset is taken from the last "-", else from the last "+".
        Dim iBias As Long = InStrRev(DateString, "-")
        If iBias = 0 Then iBias = InStrRev(DateString, "+")


        Dim MessageBias As String = ""
        If iBias > 0 Then
            MessageBias = Mid(DateString, iBias)
            DateString = Left(DateString, iBias - 1)
        End If

        Dim iComma As Long = InStr(DateString, ",")

        If iComma > 0 Then
            DateString = Mid(DateString, iComma + 1)
        End If

        DateString = Trim(DateString)

        MessageBias = Trim(MessageBias)
        ' A zone name such as "GMT" or "UT" in place of an offset is dropped and counts as +0000.
        If MessageBias = "" Then
            If Right(DateString, 1) Like "[A-Za-z]" Then DateString = Trim(Left(DateString, InStrRev(DateString, " ")))
            MessageBias = "+0000"
        End If
        Dim mm As Integer = Right(MessageBias, 2)
        Dim hh As Integer = Val(Left(MessageBias, Len(MessageBias) - 2))

        Dim d As Date = DateValue(DateString)
        d = d.Add(TimeValue(DateString).TimeOfDay)
        ' Minutes take the sign of the hours, so "-0330" gives -3:30, and subtracting it adds
        ' 3h30m to reach UTC.
        d = d.Subtract(New TimeSpan(hh, Math.Sign(hh) * mm, 0))

        Dim LocalBias As String = GetTimezoneBias()
        mm = Right(LocalBias, 2)
        hh = Val(Left(LocalBias, Len(LocalBias) - 2))
        Return d.Add(New TimeSpan(hh, Math.Sign(hh) * mm, 0))

    End Function

End Class
