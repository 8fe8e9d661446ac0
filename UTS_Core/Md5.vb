' Streams a whole file through MD5 and returns the 32-character lower-case hex digest, with
' BitConverter's dashes removed.
Namespace Security
    Public Class Md5
        ''' <summary>The file's MD5 as lower-case hex.</summary>
        Public Shared Function GetFileMd5(filePath As String) As String
            Using hasher As New MD5CryptoServiceProvider(), stream As FileStream = File.OpenRead(filePath)
                Return BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Function
    End Class
End Namespace
