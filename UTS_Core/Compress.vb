''' <summary>
''' Extracts every entry of a zip into a folder, creating each entry's directory first and
''' overwriting existing files; folder-only entries, whose Name is empty, create a directory but no
''' file.
''' </summary>
Public Class Compress
    ''' <summary>Unzips the archive into dirPath, overwriting files already there.</summary>
    Public Shared Sub LoadFromZip(dirPath As String, zipPath As String)
        Using archive As ZipArchive = ZipFile.OpenRead(zipPath)
            For Each entry As ZipArchiveEntry In archive.Entries
                Dim target As String = Path.Combine(dirPath, entry.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                If entry.Name <> "" Then entry.ExtractToFile(target, True)
            Next
        End Using
    End Sub
End Class
