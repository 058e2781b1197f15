' Stand-in for the maker's shared library LibLorbeto, which is not here: the XML helpers that
' AlveLix calls, nothing more.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace LibLorbeto.XMLClasses

    ''' <summary>
    ''' Reads and writes values between tags; tags match without regard to case.
    ''' </summary>
    Public Class clsXml

        Public Function ExtractString(ByVal Text As String, ByVal OpenTag As String, ByVal CloseTag As String) As String
            Dim iStart As Integer = Text.IndexOf(OpenTag, StringComparison.OrdinalIgnoreCase)
            If iStart < 0 Then Return ""
            iStart += OpenTag.Length
            Dim iEnd As Integer = Text.IndexOf(CloseTag, iStart, StringComparison.OrdinalIgnoreCase)
            If iEnd < 0 Then Return ""
            Return Text.Substring(iStart, iEnd - iStart)
        End Function

        Public Function ExtractInt(ByVal Text As String, ByVal OpenTag As String, ByVal CloseTag As String) As Integer
            Return CInt(Val(ExtractString(Text, OpenTag, CloseTag)))
        End Function

        Public Function ExtractBool(ByVal Text As String, ByVal OpenTag As String, ByVal CloseTag As String) As Boolean
            Return ExtractString(Text, OpenTag, CloseTag).Trim.Equals("True", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function EncloseString(ByVal Value As String, ByVal OpenTag As String, ByVal CloseTag As String) As String
            Return OpenTag & Value & CloseTag
        End Function

        Public Function EncloseInt(ByVal Value As Integer, ByVal OpenTag As String, ByVal CloseTag As String) As String
            Return OpenTag & CStr(Value) & CloseTag
        End Function

        Public Function EncloseBool(ByVal Value As Boolean, ByVal OpenTag As String, ByVal CloseTag As String) As String
            Return OpenTag & CStr(Value) & CloseTag
        End Function

        ''' <summary>
        ''' Splits the block between OuterOpen and OuterClose at each ItemClose.
        ''' </summary>
        Public Sub ExtractXMLArray(ByVal Text As String, ByVal OuterOpen As String, ByVal OuterClose As String, _
                ByVal ItemClose As String, ByRef Items() As String)
            Items = Regex.Split(ExtractString(Text, OuterOpen, OuterClose), Regex.Escape(ItemClose), RegexOptions.IgnoreCase)
        End Sub

        Public Function EncodeMime64String(ByVal Text As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(Text))
        End Function

        Public Function DecodeMime64String(ByVal Base64 As String) As Byte()
            Return Convert.FromBase64String(Base64)
        End Function

    End Class

End Namespace
