Namespace UTSModule.Service
    ''' <summary>Downloads files from the suite's FTP server.</summary>
    Public Class FtpService
        Private ReadOnly _host As String
        Private ReadOnly _port As Integer
        Private ReadOnly _user As String
        Private ReadOnly _pwd As String

        Public Sub New(host As String, port As Integer, user As String, pwd As String)
            _host = host
            _port = port
            _user = user
            _pwd = pwd
        End Sub

        ''' <summary>Copies the server's file at remotePath to localPath; the local file is made only once the server answers.</summary>
        Public Sub FtpDownload(remotePath As String, localPath As String)
            Dim request As FtpWebRequest = CType(WebRequest.Create($"ftp://{_host}:{_port}/{remotePath.TrimStart("/"c)}"), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            request.Credentials = New NetworkCredential(_user, _pwd)
            request.UseBinary = True
            Using response As WebResponse = request.GetResponse(), remote As Stream = response.GetResponseStream()
                Using local As FileStream = File.Create(localPath)
                    remote.CopyTo(local)
                End Using
            End Using
        End Sub
    End Class
End Namespace
