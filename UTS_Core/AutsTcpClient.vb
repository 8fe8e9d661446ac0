Namespace UTSModule.Service
    ''' <summary>
    ''' A TCP connection that carries one JSON object a line. ReadJsonString gives an empty string,
    ''' and closes the connection, when no line comes in time or the peer has closed.
    ''' </summary>
    Public Class AutsTcpClient
        Implements IDisposable

        Private Const ReadTimeoutMs As Integer = 3000
        Private ReadOnly _ip As String
        Private ReadOnly _port As Integer
        Private ReadOnly _client As New TcpClient
        Private _reader As StreamReader

        Public Sub New(ip As String, port As Integer)
            _ip = ip
            _port = port
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return _client.Connected
            End Get
        End Property

        Public Sub Open()
            _client.Connect(_ip, _port)
            _client.ReceiveTimeout = ReadTimeoutMs
            _reader = New StreamReader(_client.GetStream(), Encoding.UTF8)
        End Sub

        Public Sub WriteJsonString(jsonString As String)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(jsonString)
            _client.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Function ReadJsonString() As String
            Try
                Dim line As String = _reader.ReadLine()
                If line IsNot Nothing Then Return line
            Catch ex As Exception
            End Try
            _client.Close()
            Return String.Empty
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader?.Dispose()
            _client.Close()
        End Sub
    End Class
End Namespace
