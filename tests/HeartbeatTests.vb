''' <summary>Job 4: the heartbeat to the data service.</summary>
Public Class HeartbeatTests
    Inherits DataServiceTest

    <Fact>
    Public Sub HeartbeatRecordsTheRunningDataServicesVersionAndMarksItOnline()
        Dim svc As UpdateService = StartWithDataService("1.0.1.0")
        ' The flag is cleared first, so the later check for 1 can only pass if a heartbeat sets it
        ' again.
        SetField(svc, "_dsOnline", 0)

        ' Heartbeat connects through InitTcpClient, calls GetServiceLocalVersion and returns
        ' _dsVersion; this polls every 200 ms for up to 10 seconds while the newly installed data
        ' service starts.
        Assert.True(WaitUntil(Function() Heartbeat(svc) = "1.0.1.0", 10))
        Assert.Equal(1, GetField(svc, "_dsOnline"))
    End Sub

    <Fact>
    Public Sub ThirtyFailuresInARowMarkItOfflineDropTheConnectionAndWakeTheMonitor()
        ' The base class constructor has removed any data service, so every connection attempt
        ' here fails.
        Dim svc As UpdateService = StartBehindLicense()
        SetField(svc, "_serviceRunning", True)
        SetField(svc, "_waitCheckService", True)
        ' A background thread cannot keep the test process alive if KeepServiceConnect never
        ' returns.
        Dim worker As New Thread(Sub() Invoke(svc, "KeepServiceConnect", New Object() {Nothing})) With {.IsBackground = True}
        worker.Start()

        Assert.True(WaitUntil(Function() CInt(GetField(svc, "_dsOnline")) = 0, 45))
        ' Clearing the flag lets the worker's loop end after the assertions.
        SetField(svc, "_serviceRunning", False)
        Assert.False(CBool(GetField(svc, "_waitCheckService")))
        Assert.Null(GetField(svc, "_tcpClient"))
        ' LogFrom starts at the last fail-count line, so the count checked is the latest one
        ' written.
        Assert.Contains("Services NetWork FailCount [30]", LogFrom(svc, "Services NetWork FailCount"))
    End Sub

    <Fact>
    Public Sub AReplyForAnotherCommandOrAClosedPeerIsAFailureThatDoesNotThrow()
        ' The listener takes the data service's port, so this thread plays the peer.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, UtsRegistry.DataServicePort)
        listener.Start()
        Dim peer As New Thread(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()),
                      writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                    reader.ReadLine()
                    ' It answers the one request with a single line for another command, then
                    ' closes the connection when the Using block ends.
                    writer.WriteLine("{""CmdName"":5,""CmdStatus"":""Success"",""ServiceVersion"":""9.9.9.9""}")
                End Using
            End Sub)
        peer.Start()
        Dim svc As UpdateService = StartBehindLicense()
        Try
            Assert.True(CBool(Invoke(svc, "InitTcpClient")))
            Assert.False(CBool(Invoke(svc, "GetServiceLocalVersion")))
            ' The join makes the second call meet a peer that has already closed.
            peer.Join()
            Assert.False(CBool(Invoke(svc, "GetServiceLocalVersion")))
            ' The version carried in the mismatched reply is never recorded.
            Assert.Null(GetField(svc, "_dsVersion"))
        Finally
            listener.Stop()
        End Try
    End Sub
End Class
