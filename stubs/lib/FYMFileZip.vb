' Stand-in for the FYMFileZip library: reads the text of the single entry of a zip file through the
' framework's System.IO.Compression.

Imports System.IO
Imports System.IO.Compression

Namespace FYMFileZip
    Public NotInheritable Class FYMZip
        Public Shared Sub UnZipFiletoString(ByVal zipFilePath As String, ByRef text As String)
            Using archive As ZipArchive = ZipFile.OpenRead(zipFilePath)
                Using reader As New StreamReader(archive.Entries(0).Open())
                    text = reader.ReadToEnd()
                End Using
            End Using
        End Sub
    End Class
End Namespace
