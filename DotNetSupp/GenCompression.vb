Imports System.IO
Imports System.IO.Compression

Public Module GenCompression

    ''' <summary>
    ''' Extracts one entry of a zip archive into Folder, overwriting. A backslash in the archive's
    ''' path is read as the separator.
    ''' </summary>
    Public Sub DecompressFile(ByVal Archive As String, ByVal EntryName As String, ByVal Folder As String)
        Using ZipArc As ZipArchive = ZipFile.OpenRead(Archive.Replace("\"c, Path.DirectorySeparatorChar))
            ZipArc.GetEntry(EntryName).ExtractToFile(Path.Combine(Folder, EntryName), True)
        End Using
    End Sub

End Module
