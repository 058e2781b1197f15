' Stand-in for the maker's shared library LibLorbetoWin, which is not here: the shared objects
' that AlveLix uses unqualified or as Globals.x, and a log that writes to standard error.
Imports System.Reflection
Imports LibLorbeto

Namespace LibLorbetoWin.Globals

    Public Module modGlobals
        Public cLog As New clsLog
        Public cFile As New clsFile
        Public cText As New clsText
        Public cHtml As New clsHtml
        Public cXML As New XMLClasses.clsXml
        Public cEncrypt As New clsEncrypt
        Public cDecrypt As New clsDecrypt
    End Module

    Public Class clsLog

        Public Sub AddAction(ByVal Action As String)
            Console.Error.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Action)
        End Sub

        Public Sub AddAction(ByVal Action As String, ByVal Method As MethodBase)
            AddAction(Method.DeclaringType.Name & "." & Method.Name & ": " & Action)
        End Sub

        Public Sub AddAction(ByVal ex As Exception, ByVal Method As MethodBase)
            AddAction(ex.Message, Method)
        End Sub

    End Class

End Namespace
