' Stand-in for the maker's shared library LibLorbeto, which is not here: the file helpers that
' AlveLix calls. Like the Windows file system the library was written for, names of files and
' folders match without regard to case.
Imports System.IO
Imports System.Text

Namespace LibLorbeto

    Friend Module modOnDisk
        ''' <summary>
        ''' Gives each part of the path the case it has on disk; parts not found stay as given.
        ''' </summary>
        Friend Function OnDisk(ByVal FilePath As String) As String
            Dim Parent As String = Path.GetDirectoryName(FilePath)
            If String.IsNullOrEmpty(Parent) OrElse File.Exists(FilePath) OrElse Directory.Exists(FilePath) Then Return FilePath
            Parent = OnDisk(Parent)
            Dim Name As String = Path.GetFileName(FilePath)
            If Directory.Exists(Parent) Then
                For Each Entry As String In Directory.GetFileSystemEntries(Parent)
                    If String.Equals(Path.GetFileName(Entry), Name, StringComparison.OrdinalIgnoreCase) Then Return Entry
                Next
            End If
            Return Path.Combine(Parent, Name)
        End Function
    End Module

    Public Class clsFile

        Public Sub ReadUnicodeForced(ByVal Filename As String, ByRef Text As String)
            Text = File.ReadAllText(OnDisk(Filename), Encoding.Unicode)
        End Sub

        Public Sub WriteUnicodeForced(ByVal Filename As String, ByVal Text As String)
            File.WriteAllText(OnDisk(Filename), Text, Encoding.Unicode)
        End Sub

        Public Function PathOnly(ByVal Filename As String) As String
            Return Path.GetDirectoryName(Filename)
        End Function

        Public Function FileOnly(ByVal Filename As String) As String
            Return Path.GetFileName(Filename)
        End Function

        Public Function ExtOnly(ByVal Filename As String) As String
            Return Path.GetExtension(Filename).TrimStart("."c)
        End Function

        Public Function OpenRead(ByVal Filename As String) As FileStream
            Return File.OpenRead(OnDisk(Filename))
        End Function

        Public Function FileExists(ByVal Filename As String) As Boolean
            Return File.Exists(OnDisk(Filename))
        End Function

        ''' <summary>
        ''' True when the file starts with the UTF-16 byte order mark.
        ''' </summary>
        Public Function IsUnicodeFile(ByVal Filename As String) As Boolean
            Using fsInput As FileStream = OpenRead(Filename)
                Return fsInput.ReadByte() = &HFF AndAlso fsInput.ReadByte() = &HFE
            End Using
        End Function

        Public Function Filesize(ByVal Filename As String) As Long
            Return New FileInfo(OnDisk(Filename)).Length
        End Function

        Public Function FileDate(ByVal Filename As String) As Date
            Return File.GetLastWriteTime(OnDisk(Filename))
        End Function

        Public Sub EraseFile(ByVal Filename As String)
            File.Delete(OnDisk(Filename))
        End Sub

        ''' <summary>
        ''' Drops the characters that a Windows file name can't hold.
        ''' </summary>
        Public Sub CleanString(ByRef Filename As String)
            For Each BadChar As Char In "\/:*?""<>|"
                Filename = Filename.Replace(BadChar, "")
            Next
        End Sub

    End Class

End Namespace
