' Stand-in for the maker's shared library LibLorbeto, which is not here: the text and HTML
' helpers that AlveLix calls.
Imports System.Net
Imports System.Text.RegularExpressions

Namespace LibLorbeto

    Public Class clsText

        Public Sub RemoveCRLFFromEnd(ByRef Text As String)
            Text = Text.TrimEnd(ControlChars.Cr, ControlChars.Lf)
        End Sub

        Public Sub EatCrapFromEnd(ByRef Text As String)
            Text = Text.TrimEnd(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
        End Sub

        Public Sub EatCrapFromStart(ByRef Text As String)
            Text = Text.TrimStart(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
        End Sub

        Public Function RemoveDblSpaces(ByVal Text As String) As String
            Do While Text.Contains("  ")
                Text = Text.Replace("  ", " ")
            Loop
            Return Text
        End Function

    End Class

    Public Class clsHtml

        ''' <summary>
        ''' Named character references such as &amp;amp; and &amp;nbsp;.
        ''' </summary>
        Public Sub HTMLConstToChar(ByRef Text As String)
            Text = Regex.Replace(Text, "&[a-zA-Z]+;", Function(m As Match) WebUtility.HtmlDecode(m.Value))
        End Sub

        ''' <summary>
        ''' Numeric character references such as &amp;#233;.
        ''' </summary>
        Public Sub HTMLToChar(ByRef Text As String)
            Text = Regex.Replace(Text, "&#[xX]?[0-9a-fA-F]+;", Function(m As Match) WebUtility.HtmlDecode(m.Value))
        End Sub

        Public Sub StripHTML(ByRef Text As String)
            Text = Regex.Replace(Text, "<[^>]*>", "")
        End Sub

    End Class

End Namespace
