''' <summary>Jobs 1, 2, 3 and 5: start, stop, the licence check and the status report.</summary>
Public Class StartTests
    <Fact>
    Public Sub StartPreparesFoldersAndLogThenStopsAtTheRefusedLicence()
        Dim svc As New UpdateService()
        ' OnStart takes the service's start arguments; an empty array passes none.
        Invoke(svc, "OnStart", New Object() {New String() {}})

        For Each dirField As String In {"_dsDirPath", "_dsPacketDirPath", "_settingsDirPath", "_logDirPath"}
            ' The field name is the assertion message, so a failure shows which folder is missing.
            Assert.True(Directory.Exists(CStr(GetField(svc, dirField))), dirField)
        Next
        Assert.Equal(GetField(svc, "_usVersion"), UtsRegistry.UpdateServiceVersion)
        ' Today's log may hold earlier runs, so only the text from the last licence check onward
        ' is examined.
        Dim log As String = LogFrom(svc, "Begin CheckLicense")
        Assert.Contains("CheckLicense Error", log)
        ' Without this line, start never got past the licence check to the database setup.
        Assert.DoesNotContain("InitConnectParams Success", log)
        Assert.False(CBool(GetField(svc, "_serviceRunning")))
    End Sub

    <Fact>
    Public Sub LicenceIsReadButRefusedUnsignedOrWithASignatureThatDoesNotVerify()
        ' Every line but the signature is kept, so the copy is the same licence unsigned.
        Dim fields As String() = File.ReadAllLines(UtsRegistry.LicenseFilePath).Where(Function(l) Not l.StartsWith("Signature=")).ToArray()
        Dim filePath As String = Path.GetTempFileName()
        File.WriteAllLines(filePath, fields)
        Dim unsigned As New UTS_Core.UTSModule.License.License(filePath)
        ' The fields still parse without a signature; only CheckLicense refuses the file.
        Assert.Equal(2121, unsigned.FtpPort)
        Assert.Equal("uts", unsigned.DbUser)
        Assert.Throws(Of InvalidDataException)(Sub() unsigned.CheckLicense())

        ' A well-formed Base64 signature is appended that still fails verification.
        File.WriteAllLines(filePath, fields.Concat({"Signature=" & Convert.ToBase64String(New Byte(255) {})}))
        Assert.Throws(Of InvalidDataException)(Sub() Call New UTS_Core.UTSModule.License.License(filePath).CheckLicense())
        File.Delete(filePath)
    End Sub

    <Fact>
    Public Sub LogLinesReachFileAndDatabaseAndWorkersEndOnStop()
        Dim svc As UpdateService = StartBehindLicense()
        SetField(svc, "_serviceRunning", True)
        ' This is not a background thread, so the Join below shows the worker really ended.
        Dim worker As New Thread(Sub() Invoke(svc, "KeepServiceConnect", New Object() {Nothing}))
        worker.Start()
        ' A fresh GUID makes these lines unique to this run in both the log file and AppLog.
        Dim marker As String = Guid.NewGuid().ToString()
        Const CountSql As String = "select count(*) from uts_public.AppLog where LogText = @p0 and VendorName = 'Local'"

        ApplicationLog.WriteInfoLog($"before stop {marker}")
        ' Lines reach the database asynchronously, so this polls until the row appears.
        Assert.True(WaitUntil(Function() CInt(QueryScalar(CountSql, $"before stop {marker}")) = 1, 10))
        Invoke(svc, "OnStop")
        ApplicationLog.WriteInfoLog($"after stop {marker}")

        Assert.True(worker.Join(5000))
        Assert.Contains($"after stop {marker}", LogFrom(svc, $"before stop {marker}"))
        ' After OnStop, lines still reach the file but no longer the database.
        Assert.Equal(0, CInt(QueryScalar(CountSql, $"after stop {marker}")))
    End Sub

    <Fact>
    Public Sub StatusReportWritesTheRowAndTheErrorMessageOnce()
        Dim svc As UpdateService = StartBehindLicense()
        Const RowSql As String = "select concat_ws('|', DsVersion, DsOnline, DsErrMsg) from uts_public.DataServiceList where DsIndex = @p0 and LastUpdateTime is not null"
        ' Clearing LastUpdateTime makes RowSql match only after the report has written the row.
        QueryScalar("update uts_public.DataServiceList set DsVersion = null, DsOnline = 0, LastUpdateTime = null, DsErrMsg = null where DsIndex = @p0", UtsRegistry.DataServiceIndex)
        SetField(svc, "_dsVersion", "1.0.1.0")
        SetField(svc, "_usErrMsg", "DataService  unable upgrade")
        SetField(svc, "_serviceRunning", True)

        Dim worker As New Thread(Sub() Invoke(svc, "UpdateServiceInfo", New Object() {Nothing})) With {.IsBackground = True}
        worker.Start()
        Assert.True(WaitUntil(Function() QueryScalar(RowSql, UtsRegistry.DataServiceIndex) IsNot Nothing, 10))
        SetField(svc, "_serviceRunning", False)

        ' concat_ws joins the version, online flag and error message with '|'.
        Assert.Equal("1.0.1.0|1|DataService  unable upgrade", QueryScalar(RowSql, UtsRegistry.DataServiceIndex))
        ' The message is cleared to an empty string once reported, so it is written only once.
        Assert.True(WaitUntil(Function() CStr(GetField(svc, "_usErrMsg")) = "", 5))
    End Sub
End Class
