Imports LibLorbeto
''' <summary>
''' Holds one MIME section's parsed fields; every text field starts empty rather than Nothing, so
''' callers can skip null checks.
''' </summary>
Public Class clsMimeType
  Const Modulename = "clsMimeType"

  Public ContentType As String = "" ''Content type (e.g. multipart/mixed)
  Public Content As String = "" ''Content of a text section
  Public Filename As String = "" ''File name of an attachment
  Public SectionName As String = "" ''Section name (e.g. name or filename)
  Public Encoding As String = "" ''Encoding (e.g. base64)
  Public Charset As String = "" ''Char set (e.g. us-ascii)
  Public Format As String = "" ''Format (e.g. flowed)
  Public Size As Integer ''Size of data

End Class
