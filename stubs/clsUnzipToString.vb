' Stand-in for the maker's shared library LibLorbeto, which is not here: reads one zip entry as
' text through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace LibLorbeto

    Public Class clsUnzipToString

        Public Function UnzipToString(ByVal ZipFilename As String, ByVal EntryName As String) As String
            Using cZip As ZipArchive = ZipFile.OpenRead(OnDisk(ZipFilename))
                Using cReader As New StreamReader(cZip.GetEntry(EntryName).Open())
                    Return cReader.ReadToEnd()
                End Using
            End Using
        End Function

    End Class

End Namespace
