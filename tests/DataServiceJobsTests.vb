''' <summary>Jobs 6 to 10: keeping the data service installed, running and up to date, through DetectionService.</summary>
Public Class DataServiceJobsTests
    Inherits DataServiceTest

    ''' <summary>
    ''' The path where the tests expect a version's exe: RootPath, then a folder named after the
    ''' data service, then the version, then &lt;name&gt;.exe.
    ''' </summary>
    Private Shared Function ExePath(version As String) As String
        Return Path.Combine(UtsRegistry.RootPath, UtsRegistry.DataServiceName, version, UtsRegistry.DataServiceName & ".exe")
    End Function

    <Fact>
    Public Sub InstallsTheLatestPackageWhenTheServiceIsMissing()
        StartWithDataService("1.0.1.0")

        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(Name))
        ' GetFullPath normalises the registered ImagePath so that it can be compared with the
        ' expected path.
        Assert.Equal(ExePath("1.0.1.0"), Path.GetFullPath(UtsRegistry.DataServiceFilePath))
        Assert.True(File.Exists(ExePath("1.0.1.0")))
    End Sub

    <Fact>
    Public Sub APackageWhoseMd5DoesNotMatchIsDeletedAndNothingInstalled()
        Publish("1.0.1.0")
        Dim svc As UpdateService = StartBehindLicense()
        ' Overwrites the published MD5 with 32 zeros so it no longer matches the package; the
        ' downloaded zip must then be deleted and nothing installed.
        QueryScalar("update uts_public.SwUpdate set PackageMd5 = @p0 where ProductName = @p1", New String("0"c, 32), Name)
        Invoke(svc, "DetectionService")

        Assert.False(WinService.ServicesExists(Name))
        Assert.False(File.Exists(Path.Combine(CStr(GetField(svc, "_dsPacketDirPath")), "DataService_1.0.1.0.zip")))
        Assert.Contains("CheckDataServicePacket Fail", LogFrom(svc, "Begin DownloadServicePacket"))
    End Sub

    <Theory>
    <InlineData("PackageName", "../DataService_1.0.1.0.zip")>
    <InlineData("LastVersion", "../../1.0.1.0")>
    Public Sub APackageNameOrVersionThatLeavesItsFolderIsRefused(column As String, value As String)
        Publish("1.0.1.0")
        Dim svc As UpdateService = StartBehindLicense()
        ' Each case writes a value containing ../ into one column; both cases must be refused with
        ' the same log message before anything is installed.
        QueryScalar($"update uts_public.SwUpdate set `{column}` = @p0 where ProductName = @p1", value, Name)
        Invoke(svc, "DetectionService")

        Assert.False(WinService.ServicesExists(Name))
        Assert.Contains("Invalid PackageName", LogFrom(svc, "Begin DownloadServicePacket"))
    End Sub

    <Fact>
    Public Sub StartsAStoppedServiceAndUnpacksItAgainAfterThreeFailedStarts()
        Dim svc As UpdateService = StartWithDataService("1.0.1.0")
        Assert.True(WinService.StopService(Name))
        ' Stopping takes effect asynchronously, so the test waits for Stopped before running
        ' detection.
        Assert.True(WaitUntil(Function() WinService.ServicesStatus(Name) = WinService.ServiceStatusEnum.Stopped, 15))
        Invoke(svc, "DetectionService")
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(Name))

        WinService.StopService(Name)
        Assert.True(WaitUntil(Function() WinService.ServicesStatus(Name) = WinService.ServiceStatusEnum.Stopped, 15))
        ' With the exe deleted, starts fail: after two more detections the service is still
        ' stopped, and only the third unpacks the package again and starts it.
        File.Delete(ExePath("1.0.1.0"))
        Invoke(svc, "DetectionService")
        Invoke(svc, "DetectionService")
        Assert.Equal(WinService.ServiceStatusEnum.Stopped, WinService.ServicesStatus(Name))
        Invoke(svc, "DetectionService")
        Assert.True(File.Exists(ExePath("1.0.1.0")))
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(Name))
    End Sub

    <Fact>
    Public Sub RestartsARunningServiceThatIsOffline()
        Dim svc As UpdateService = StartWithDataService("1.0.1.0")
        ' Marking the service offline while its process still runs must make detection restart it,
        ' as the ReStart log line shows.
        SetField(svc, "_dsOnline", 0)
        Invoke(svc, "DetectionService")

        Assert.Contains($"ReStart {Name} Service Success!", LogFrom(svc, "ReStart"))
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(Name))
    End Sub

    <Fact>
    Public Sub UpgradesToTheNewPublishedVersionWhichTheHeartbeatConfirms()
        Dim svc As UpdateService = StartWithDataService("1.0.1.0")
        ' The heartbeat must report the first version before the new one is published, so the
        ' later wait measures the upgrade alone.
        Assert.True(WaitUntil(Function() Heartbeat(svc) = "1.0.1.0", 10))

        Publish("1.0.2.0")
        Invoke(svc, "DetectionService")
        Assert.True(WaitUntil(Function() Heartbeat(svc) = "1.0.2.0", 10))
        Assert.Equal(ExePath("1.0.2.0"), Path.GetFullPath(UtsRegistry.DataServiceFilePath))
        Assert.Contains("Upgrade DataService To 1.0.2.0 Success!", LogFrom(svc, "Upgrade DataService To"))
    End Sub

    <Fact>
    Public Sub TheThirdUnconfirmedUpgradePutsAnErrorMessageIntoTheStatus()
        Dim svc As New UpdateService()
        Dim reply As New TaskJsonParam(TaskJsonParam.CmdNamesEnum.GetServiceVersion, "Admin", Name) With {.ServiceVersion = "1.0.1.0"}
        SetField(svc, "_lastDsVersion", "1.0.2.0")
        For i As Integer = 1 To 3
            Assert.True(String.IsNullOrEmpty(CStr(GetField(svc, "_usErrMsg"))))
            ' _uploaded is set again each round so each call counts as a fresh unconfirmed
            ' upgrade; the message must stay empty after the first two calls and appear after the
            ' third.
            SetField(svc, "_uploaded", True)
            Invoke(svc, "DealServiceVersion", reply)
        Next
        Assert.Equal("DataService  unable upgrade", GetField(svc, "_usErrMsg"))
    End Sub

    <Fact>
    Public Sub WinServiceCallsWorkAgainstTheServiceControlManager()
        Assert.False(WinService.ServicesExists("NoSuchService"))
        Assert.Equal(WinService.ServiceStatusEnum.Nonentity, WinService.ServicesStatus("NoSuchService"))
        ' Unlike ServicesStatus, which reports Nonentity for an unknown service,
        ' TestingServicesStatus throws.
        Assert.Throws(Of Exception)(Function() WinService.TestingServicesStatus("NoSuchService"))
        Assert.Equal("已启动", WinService.GetEnumDescription(WinService.ServiceStatusEnum.Started))

        StartWithDataService("1.0.1.0")
        Assert.True(WinService.TestingServicesStatus(Name))
        Assert.True(WinService.StopService(Name))
        Assert.True(WaitUntil(Function() Not WinService.TestingServicesStatus(Name), 15))
        Assert.True(WinService.RestartService(Name))
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(Name))
        ' Uninstalling by the registered exe path must remove the service's registration.
        WinService.UnInstallService(UtsRegistry.DataServiceFilePath, Nothing)
        Assert.False(WinService.ServicesExists(Name))
    End Sub

    <Fact>
    Public Sub RestartGivesUpOnAServiceThatNeverFinishesStopping()
        StartWithDataService("1.0.1.0")
        ' A hung service: stopped with SIGSTOP, its process lives on and never acts on the SIGTERM that Stop sends.
        Dim pid As String = File.ReadAllText(Path.Combine(Path.GetTempPath(), Name & ".lock")).Trim()
        Process.Start("kill", $"-STOP {pid}").WaitForExit()
        Try
            Dim restart As Tasks.Task(Of Boolean) = Tasks.Task.Run(Function() WinService.RestartService(Name))
            ' RestartService must return within 60 seconds and report failure rather than wait on
            ' the hung process.
            Assert.True(restart.Wait(TimeSpan.FromSeconds(60)))
            Assert.False(restart.Result)
        Finally
            ' Resumed in Finally so the process can act on the pending SIGTERM even when an
            ' assertion fails.
            Process.Start("kill", $"-CONT {pid}").WaitForExit()
        End Try
    End Sub
End Class
