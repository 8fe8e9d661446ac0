<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches UpdateService's private steps through reflection and takes them in the order OnStart does,
''' past the licence check: no valid licence exists here, so the licence is read but not checked.
''' </summary>
Friend Module TestSteps
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Friend Function Invoke(svc As UpdateService, name As String, ParamArray args As Object()) As Object
        Return GetType(UpdateService).GetMethod(name, Flags).Invoke(svc, args)
    End Function

    Friend Function GetField(svc As UpdateService, name As String) As Object
        Return GetType(UpdateService).GetField(name, Flags).GetValue(svc)
    End Function

    Friend Sub SetField(svc As UpdateService, name As String, value As Object)
        GetType(UpdateService).GetField(name, Flags).SetValue(svc, value)
    End Sub

    Friend Function StartBehindLicense() As UpdateService
        Dim svc As New UpdateService()
        Invoke(svc, "InitServiceInfo")
        Invoke(svc, "CreateSystemFolder")
        ApplicationLog.InitApplicationLogInfo(CStr(GetField(svc, "_logDirPath")), CStr(GetField(svc, "_usName")))
        Dim license As New UTS_Core.UTSModule.License.License(UtsRegistry.LicenseFilePath)
        SetField(svc, "_license", license)
        UtsDb.InitConnectParams(license)
        ApplicationLog.VendorName = license.VendorName
        ApplicationLog.StartSaveLogToDatabase()
        SetField(svc, "_ftpClient", New FtpService(UtsRegistry.FtpHost, license.FtpPort, license.FtpUser, license.FtpPwd))
        Return svc
    End Function

    ''' <summary>Today's log from the last line that holds the marker on.</summary>
    Friend Function LogFrom(svc As UpdateService, marker As String) As String
        Dim log As String = File.ReadAllText(Path.Combine(CStr(GetField(svc, "_logDirPath")), $"{DateTime.Now:yyyy-MM-dd}.log"))
        Return log.Substring(Math.Max(0, log.LastIndexOf(marker)))
    End Function

    Friend Function WaitUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    Friend Function QueryScalar(sql As String, ParamArray values As Object()) As Object
        Using conn As New MySqlConnection(UtsDb.RemoteConnString), cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Publishes a version of the stand-in data service with stubs/publish.sh, as its README says.</summary>
    Friend Sub Publish(version As String)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "stubs", "publish.sh"))
            dir = dir.Parent
        End While
        Using p As Process = Process.Start(New ProcessStartInfo("bash", $"stubs/publish.sh {version}") With {.WorkingDirectory = dir.FullName, .UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Uninstalls the data service if it is installed, which stops it too, and removes its files.</summary>
    Friend Sub RemoveDataService()
        If WinService.ServicesExists(UtsRegistry.DataServiceName) Then WinService.UnInstallService(UtsRegistry.DataServiceFilePath, Nothing)
        Dim dir As String = Path.Combine(UtsRegistry.RootPath, UtsRegistry.DataServiceName)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub
End Module

''' <summary>Tests that install the data service: each begins and ends with none installed or running.</summary>
Public MustInherit Class DataServiceTest
    Implements IDisposable

    Protected ReadOnly Name As String = UtsRegistry.DataServiceName

    Protected Sub New()
        RemoveDataService()
    End Sub

    ''' <summary>Publishes the version, then lets DetectionService install the missing data service from it.</summary>
    Protected Shared Function StartWithDataService(version As String) As UpdateService
        Publish(version)
        Dim svc As UpdateService = StartBehindLicense()
        Invoke(svc, "DetectionService")
        Return svc
    End Function

    ''' <summary>One heartbeat as KeepServiceConnect sends it; gives the version it recorded.</summary>
    Protected Shared Function Heartbeat(svc As UpdateService) As String
        If CBool(Invoke(svc, "InitTcpClient")) Then Invoke(svc, "GetServiceLocalVersion")
        Return CStr(GetField(svc, "_dsVersion"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveDataService()
    End Sub
End Class
