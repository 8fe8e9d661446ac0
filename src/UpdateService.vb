' Supervises a separate data service that runs as a Windows service. It keeps it installed,
' started, online and at the package version listed in a remote database, and reports its state
' back to that database. OnStart resolves paths, checks the license and then queues three
' independent thread-pool loops. A one-second heartbeat asks the data service for its version over
' local TCP. A five-minute detection loop installs, starts, restarts or upgrades it from an FTP
' package checked by MD5. A one-minute loop writes version, online flag and error text to the
' remote table. The loops coordinate only through shared fields. _serviceRunning ends them,
' _serviceUpdating pauses the heartbeat, _dsOnline and _waitCheckService let heartbeat failures
' trigger an early restart, and _uploaded with _lastDsVersion confirm an upgrade on the next
' heartbeat reply.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Text
Imports UTS_Core
Imports UTS_Core.Compress
Imports UTS_Core.DebugLog
Imports UTS_Core.Runtime
Imports UTS_Core.Security
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.Client
Imports UTS_Core.UTSModule.DataService
Imports UTS_Core.UTSModule.DbConnect
Imports UTS_Core.UTSModule.DbTableModel
Imports UTS_Core.UTSModule.DbTableModel.Manage
Imports UTS_Core.UTSModule.Service
Public Class UpdateService
    Inherits ServiceBase
    ''' <summary>
    ''' _dsName serves as the Windows service name, the product-name filter in the update table and
    ''' the executable file name inside each unpacked version folder. _dsIndex is placed unquoted
    ''' into the where clause of the status update.
    ''' </summary>
    Private _dsName, _dsIndex As String
    '数据服务目录和文件目录
    Private _dsDirPath As String
    ''' <summary>
    ''' Downloaded packets are kept here, and a packet file that already exists is reused without
    ''' downloading again; only its MD5 is checked.
    ''' </summary>
    Private _dsPacketDirPath As String
    ''' <summary>
    ''' Version last reported by the data service over TCP. It stays empty until the first
    ''' successful reply, and while empty NeedToUpdateService refuses every upgrade.
    ''' </summary>
    Private _dsVersion As String
    '数据服务现在在线状态
    Private _dsOnline As Integer
    ''' <summary>
    ''' Version of the most recently installed packet, compared with the next reported version while
    ''' _uploaded is set.
    ''' </summary>
    Private _lastDsVersion As String
    '监控服务运行状态
    Private _serviceRunning As Boolean
    '更新服务目录
    Private _logDirPath As String
    Private _settingsDirPath As String
    '更新服务版本
    Private _usVersion As String
    ''' <summary>
    ''' Set by UpdateUpgradeFailCount and read by UpdateServiceInfo, which clears it only after the
    ''' text has been written to the database.
    ''' </summary>
    Private _usErrMsg As String
    Private _usName As String

    ''' <summary>
    ''' Set after a successful install and consumed by the next version reply, so each install is
    ''' checked exactly once.
    ''' </summary>
    Private _uploaded As Boolean '是否上传更新至服务器
    ''' <summary>
    ''' While set, the heartbeat loop skips its checks, so the disconnect expected during reinstall
    ''' does not count toward the heartbeat limit.
    ''' </summary>
    Private _serviceUpdating As Boolean '数据服务正在升级
    ''' <summary>
    ''' Set at the start of each five-minute wait; the heartbeat clears it on reaching its limit so
    ''' detection runs again within about a second.
    ''' </summary>
    Private _waitCheckService As Boolean '等待检测服务
    '服务错误计数
    Private _startServiceFailCount As Integer = 0
    ''' <summary>
    ''' After three failed start or restart attempts, counted across detection cycles, the packet is
    ''' installed again.
    ''' </summary>
    Private ReadOnly _startServiceFailMaxCount As Integer = 3
    Private _upgradeServiceFailCount As Integer = 0
    ''' <summary>
    ''' Every third failed upgrade sets _usErrMsg and restarts the count.
    ''' </summary>
    Private ReadOnly _upgradeServiceFailMaxCount As Integer = 3
    Private _serviceHeartBeatFailCount As Integer = 0
    ''' <summary>
    ''' With a one-second heartbeat, about thirty consecutive failures pass before the data service
    ''' is marked offline.
    ''' </summary>
    Private ReadOnly _serviceHeartBeatFailMaxCount As Integer = 30

    ''' <summary>
    ''' Created in OnStart after the license is read, because its port and credentials come from the
    ''' license.
    ''' </summary>
    Private _ftpClient As FtpService
    '下载路径
    Private ReadOnly _ftpUpdateDirPath As String = "/uts_Manager/AUTS/Service"

    '监控服务通信
    Private _tcpClient As Service.AutsTcpClient

    ''' <summary>
    ''' Supplies the database connection parameters, the vendor name for logging and the FTP port
    ''' and credentials.
    ''' </summary>
    Private _license As UTSModule.License.License

    ''' <summary>
    ''' User name sent in every TCP request to the data service.
    ''' </summary>
    Private _user As String = "Admin"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Paths must be resolved before folders are created, and folders before log initialisation.
    ''' The license must load before the database parameters and FTP client, which both read it. If
    ''' the license fails, OnStart returns normally without queueing any loop, so the service stays
    ''' started but idle.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        '等待数据库启动完成
        Call System.Threading.Thread.Sleep(3000)

        Call InitServiceInfo()
        Call CreateSystemFolder()

        Call ApplicationLog.InitApplicationLogInfo(_logDirPath, My.Application.Info.ProductName)

        If Not CheckLicense() Then
            Exit Sub
        End If

        Call UtsDb.InitConnectParams(_license)
        Call ApplicationLog.WriteInfoLog("InitConnectParams Success.")
        ApplicationLog.VendorName = _license.VendorName

        Call ApplicationLog.StartSaveLogToDatabase()
        ' FTP host comes from the registry, port and credentials from the license.
        _ftpClient = New FtpService(UtsRegistry.FtpHost, _license.FtpPort, _license.FtpUser, _license.FtpPwd)

        ' Must be true before the loops are queued, or each While would exit at once.
        _serviceRunning = True

        Call ApplicationLog.WriteTraceLog("Start Monitor!")

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf KeepServiceConnect)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf UpdateMonitor)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf UpdateServiceInfo)
    End Sub

    ''' <summary>
    ''' Only clears the flag; each loop ends at its next check. The one-minute loop can take up to a
    ''' minute, and the detection wait loop does not test the flag, so it can take up to its full
    ''' five minutes.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Call StopUpdateMonitor()

        Call ApplicationLog.WriteTraceLog("UpdateService OnStop")

        Call ApplicationLog.StopSaveLogToDatabase()
    End Sub

    Private Sub InitServiceInfo()
        ' Starts as online so the first status write reports 1 before any heartbeat has answered.
        _dsOnline = 1
        _dsIndex = UtsRegistry.DataServiceIndex
        _dsName = UtsRegistry.DataServiceName

        ' Each packet is unpacked into a subfolder of this path named after its version, for
        ' example RootPath\DataServiceName\2.1.
        _dsDirPath = String.Format("{0}\{1}", UtsRegistry.RootPath, UtsRegistry.DataServiceName)
        _dsPacketDirPath = String.Format("{0}\DataServiceDownload", UtsRegistry.RootPath)

        _usName = My.Application.Info.ProductName
        _usVersion = My.Application.Info.Version.ToString()
        _usErrMsg = String.Empty

        _logDirPath = String.Format("{0}\Log\{1}", UtsRegistry.RootPath, My.Application.Info.ProductName)

        _settingsDirPath = String.Format("{0}\Settings", UtsRegistry.UpdateServiceDirPath)

        ' Publishes this updater's own version to the registry.
        UtsRegistry.UpdateServiceVersion = _usVersion
    End Sub

    Private Sub CreateSystemFolder()
        ' CreateDirectory does nothing for folders that already exist, so repeated starts need no
        ' existence checks.
        Call System.IO.Directory.CreateDirectory(_dsDirPath)
        Call System.IO.Directory.CreateDirectory(_dsPacketDirPath)
        Call System.IO.Directory.CreateDirectory(_settingsDirPath)
        Call System.IO.Directory.CreateDirectory(_logDirPath)
    End Sub

    Private Sub StopUpdateMonitor()
        _serviceRunning = False
    End Sub

    Private Sub KeepServiceConnect(ByVal obj As Object)
        While _serviceRunning
            Call System.Threading.Thread.Sleep(1000)
            If _serviceUpdating Then
                Continue While
            End If
            ' Each failed connect or exchange adds one to the heartbeat count, and any success
            ' resets it, so the limit counts consecutive failures only.
            If Not InitTcpClient() Then
                Call UpdateServiceHeartBeatFailCount()
                Continue While
            End If
            If Not GetServiceLocalVersion() Then
                Call UpdateServiceHeartBeatFailCount()
                Continue While
            End If
            Call ResetServiceHeartBeatFailCount()
        End While
    End Sub

    Private Sub UpdateServiceInfo(ByVal obj As Object)
        ' 60000 ms, one status write per minute.
        Dim period As Integer = 60000

        While _serviceRunning
            Dim sql As New StringBuilder
            ' The statement is built by string formatting: version and error text are quoted,
            ' while online flag and index are inserted as bare values.
            sql.Append(String.Format("update `{0}`.`{1}` set ", UtsDb.RemotePublicDb, DataServiceListTable.TableName))
            sql.Append(String.Format("`{0}` = '{1}' ", DataServiceListTable.ColNames.DsVersion, _dsVersion))
            sql.Append(String.Format(",`{0}` = {1} ", DataServiceListTable.ColNames.DsOnline, _dsOnline))
            sql.Append(String.Format(",`{0}` =  current_timestamp() ", DataServiceListTable.ColNames.LastUpdateTime))
            ' Snapshot taken so the clear after the write can tell whether another thread replaced
            ' the message in between.
            Dim errMsg As String = _usErrMsg
            ' The error column is only written when there is text, so clearing _usErrMsg leaves
            ' the last stored message in the table unchanged.
            If Not String.IsNullOrEmpty(errMsg) Then
                sql.Append(String.Format(",`{0}` = '{1}' ", DataServiceListTable.ColNames.DsErrMsg, errMsg))
            End If
            sql.Append(String.Format("where `{0}` = {1}", DataServiceListTable.ColNames.DsIndex, _dsIndex))

            Try
                Using dbExe As New Database.DbExecutor(UtsDb.RemoteDbType, UtsDb.RemoteConnString)
                    dbExe.Open()

                    dbExe.ExecuteNonQuery(sql.ToString())
                    '写入成功后才清除错误信息,期间另一线程写入的新信息保留
                    System.Threading.Interlocked.CompareExchange(Of String)(_usErrMsg, String.Empty, errMsg)
                    dbExe.Close()
                End Using
            Catch ex As Exception
                Call ApplicationLog.WriteErrorLog(String.Format("Update ServiceInfo Error:{0}", ex.Message))
            End Try

            System.Threading.Thread.Sleep(period)
        End While
    End Sub

    Private Sub UpdateMonitor(ByVal obj As Object)
        ' 300000 ms, five minutes between detection cycles unless the heartbeat cuts the wait
        ' short.
        Dim period As Integer = 300000

        While _serviceRunning
            ' Exceptions are caught per cycle so one failed detection does not end the loop.
            Try
                Call DetectionService()
            Catch ex As Exception
                Call ApplicationLog.WriteErrorLog(String.Format("DetectionService Error:{0}", ex.Message))
            End Try

            ' The wait is polled once a second. When UpdateServiceHeartBeatFailCount clears
            ' _waitCheckService, the remaining wait is skipped and DetectionService runs again.
            Dim waitStartTime As DateTime = Now
            _waitCheckService = True
            While (Now - waitStartTime).TotalMilliseconds < period
                If _waitCheckService = False Then
                    Exit While
                End If
                Threading.Thread.Sleep(1000)
            End While
        End While
    End Sub

    ''' <summary>
    ''' Checks run in order and each branch returns, so one cycle takes at most one action. A
    ''' missing service is installed, a stopped one is started, a running but offline one is
    ''' restarted, and only a running, online service is checked for an upgrade.
    ''' </summary>
    Private Sub DetectionService()
        If Not WinService.ServicesExists(_dsName) Then
            Call ApplicationLog.WriteTraceLog(String.Format("{0} Service Not Exists,Begin Download Packet And Install Service!", _dsName))
            ' Called with the default serviceExists of False, so the unpacked executable is
            ' registered as a new service.
            Call InstallDataService()
            Return
        End If

        If WinService.ServicesStatus(_dsName) <> WinService.ServiceStatusEnum.Started Then
            Call ApplicationLog.WriteTraceLog(String.Format("{0} Service Not Running!Status:{1},Begin StartService!", _dsName, WinService.ServicesStatus(_dsName)))
            If Not WinService.StartService(_dsName) Then
                Call UpdateStartServiceFailCount()
                Return
            End If
            Call ApplicationLog.WriteTraceLog(String.Format("Start {0} Service Success!", _dsName))
            Return
        End If

        ' _dsOnline is 0 only after the heartbeat limit was reached; the next successful version
        ' reply sets it back to 1.
        If _dsOnline = 0 Then
            If Not WinService.RestartService(_dsName) Then
                Call UpdateStartServiceFailCount()
                Return
            End If

            Call ApplicationLog.WriteTraceLog(String.Format("ReStart {0} Service Success!", _dsName))
            Return
        End If

        ' Reached only when the service is running and online, which ends any streak of start
        ' failures.
        Call ResetStartServiceFailCount()

        ' A True result means the old service was uninstalled, so InstallDataService with
        ' serviceExists False registers the new version.
        If UpgradeDataService() Then
            Call InstallDataService()
            Return
        End If
        Console.WriteLine("服务已是最新版本!")
        Return
    End Sub

    ''' <summary>
    ''' Returns True only when a package record exists, the versions differ and the uninstall
    ''' succeeded. It returns False when the record is missing, the local version is unknown, the
    ''' versions match or the uninstall throws.
    ''' </summary>
    Private Function UpgradeDataService() As Boolean
        Dim updateInfo As UpdatePackageInfo = GetDataServiceInfo()
        If updateInfo Is Nothing Then
            Return False
        End If
        ' Executable path of the currently installed service, read from the registry.
        Dim serviceFilePath As String = UtsRegistry.DataServiceFilePath

        ' Any difference triggers an upgrade, not only a newer remote version, so the remote
        ' version can also move the service backwards.
        If Not NeedToUpdateService(_dsVersion, updateInfo.LastVersion) Then
            Return False
        End If

        Call ApplicationLog.WriteTraceLog(String.Format("Relldy To Update DataService,LocalVer:{0},RemoteVer:{1}", _dsVersion, updateInfo.LastVersion))
        Try
            Call WinService.UnInstallService(serviceFilePath, Nothing)
            Call ApplicationLog.WriteTraceLog(String.Format("{0} UnInstallService Success!", serviceFilePath))
        Catch ex As Exception
            Call ApplicationLog.WriteTraceLog(String.Format("{0} UnInstallService Fail,{1}", serviceFilePath, ex.Message))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' _serviceUpdating stays true for the whole call and every exit path clears it. Package info
    ''' is fetched again here, so an upgrade queries the table twice.
    ''' </summary>
    Private Sub InstallDataService(ByVal Optional serviceExists As Boolean = False)
        _serviceUpdating = True

        Dim packetInfo As UpdatePackageInfo = GetDataServiceInfo()
        If packetInfo Is Nothing Then
            _serviceUpdating = False
            Exit Sub
        End If
        Call ApplicationLog.WriteTraceLog("Begin DownloadServicePacket...")
        If Not DownloadServicePacket(packetInfo, serviceExists) Then
            Call ApplicationLog.WriteTraceLog("DownloadServicePacket Fail!")
            ' Only failures from download onward count as upgrade failures; a missing package
            ' record does not.
            Call UpdateUpgradeFailCount()
            _serviceUpdating = False
            Exit Sub
        End If

        Call ApplicationLog.WriteTraceLog("DownloadServicePacket Success!")
        _serviceUpdating = False
    End Sub

    ''' <summary>
    ''' Reads version, MD5 and package name from the software update table for the product named
    ''' _dsName. It returns Nothing when the database is unreachable, no row matches or any
    ''' exception occurs.
    ''' </summary>
    Private Function GetDataServiceInfo() As UpdatePackageInfo
        Try
            If Not DbConnector.CanConnectToRemote() Then
                Call ApplicationLog.WriteWarningLog("Can’t Connect To Database!")
                Return Nothing
            End If
            Using dbExe As New Database.DbExecutor(UtsDb.RemoteDbType, UtsDb.RemoteConnString)
                dbExe.Open()

                '查找服务的最新版本号
                Dim tblNames As String = DbTableModel.Manage.SwUpdateTable.TableName
                Dim colNames As New List(Of String) From {$"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.LastVersion}",
                                                        $"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.PackageMd5}",
                                                        $"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.PackageName}"
                }
                ' The service name is quoted into the filter text.
                Dim whereSql As String = $"`{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.ProductName}` = '{_dsName}'"
                Dim dt As DataTable = dbExe.ExecuteDataTable(dbExe.CmdHelper.DbSearch(UtsDb.RemotePublicDb, colNames, tblNames, whereSql), True)

                If dt.Rows.Count <= 0 Then
                    Call ApplicationLog.WriteErrorLog(String.Format("Database Can’t Find [{0}] Software!", _dsName))
                    dbExe.Close()
                    Return Nothing
                End If

                ' Only the first row is used if several rows match the product name.
                Dim updateInfo As New UpdatePackageInfo With {
                    .BinPackageMd5 = dt.Rows(0)($"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.PackageMd5}").ToString(),
                    .LastVersion = dt.Rows(0)($"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.LastVersion}").ToString(),
                    .PackageName = dt.Rows(0)($"{DbTableModel.Manage.SwUpdateTable.ColNamesEnum.PackageName}").ToString()
                }
                dbExe.Close()
                Return updateInfo
            End Using
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog(String.Format("GetServiceRemoteVersion Error:{0}!", ex.Message))
            Return Nothing
        End Try
    End Function

    Private Sub ResetServiceHeartBeatFailCount()
        _serviceHeartBeatFailCount = 0
    End Sub

    ''' <summary>
    ''' Example: on the thirtieth consecutive failure the data service is marked offline, the count
    ''' returns to 0 and the TCP client is dropped. The monitor's wait then ends so DetectionService
    ''' restarts the service.
    ''' </summary>
    Private Sub UpdateServiceHeartBeatFailCount()
        _serviceHeartBeatFailCount += 1
        If _serviceHeartBeatFailCount < _serviceHeartBeatFailMaxCount Then
            Exit Sub
        End If
        Call ApplicationLog.WriteErrorLog($"Services NetWork FailCount [{_serviceHeartBeatFailCount}] Is greater than the limit {_serviceHeartBeatFailMaxCount}")
        _dsOnline = 0
        Call ResetServiceHeartBeatFailCount()
        Call ResetTcpConnection()
        _waitCheckService = False
    End Sub

    Private Sub ResetStartServiceFailCount()
        _startServiceFailCount = 0
    End Sub

    ''' <summary>
    ''' Counts start failures across detection cycles. On the third failure the count resets and the
    ''' packet is reinstalled on the monitor thread, reusing the existing service registration when
    ''' one is present.
    ''' </summary>
    Private Sub UpdateStartServiceFailCount()
        _startServiceFailCount += 1
        Call ApplicationLog.WriteWarningLog(String.Format("StartDataService Fail,FailCount:{0}!", _startServiceFailCount))
        If _startServiceFailCount < _startServiceFailMaxCount Then
            Exit Sub
        End If
        Call ApplicationLog.WriteErrorLog(String.Format("StartDataService Fail,FailCount:{0} Is Greater Than The Limit {1},Begin Reset DataService!", _startServiceFailCount, _startServiceFailMaxCount))
        Call ResetStartServiceFailCount()
        Call InstallDataService(WinService.ServicesExists(_dsName))
    End Sub

    Private Sub ResetUpgradeFailCount()
        _upgradeServiceFailCount = 0
    End Sub

    ''' <summary>
    ''' Failures one and two are only logged; the third sets _usErrMsg for the next status write and
    ''' returns the count to 0.
    ''' </summary>
    Private Sub UpdateUpgradeFailCount()
        _upgradeServiceFailCount += 1
        Call ApplicationLog.WriteErrorLog(String.Format("Upgrade DataService Error,Count：{0}", _upgradeServiceFailCount))
        If _upgradeServiceFailCount >= _upgradeServiceFailMaxCount Then
            _upgradeServiceFailCount = 0
            _usErrMsg = "DataService  unable upgrade"
            Call ApplicationLog.WriteErrorLog("DataService  unable upgrade")
        End If
    End Sub

    ''' <summary>
    ''' Validates the derived paths, ensures the folders exist, downloads the packet if absent,
    ''' checks its MD5, unzips it into a version folder, installs it as a service if required,
    ''' starts it and records the version. It pauses two seconds between stages and returns False at
    ''' the first failed step; only an MD5 mismatch deletes the packet file.
    ''' </summary>
    Private Function DownloadServicePacket(ByVal packetInfo As UpdatePackageInfo, Optional serviceExists As Boolean = True) As Boolean
        ' PackageName and LastVersion come from the database and become parts of local file paths.
        Dim localPacketFilePath As String = String.Format("{0}\{1}", _dsPacketDirPath, packetInfo.PackageName)
        Dim ftpPacketFilePath As String = String.Format("{0}/{1}", _ftpUpdateDirPath, packetInfo.PackageName)

        Dim dsLocalDirPath As String = String.Format("{0}\{1}", _dsDirPath, packetInfo.LastVersion)

        ' Rejects values that resolve outside their folders; for example a PackageName of
        ' ..\..\a.zip resolves above _dsPacketDirPath and fails here.
        If Not IsPathInsideDirectory(_dsPacketDirPath, localPacketFilePath) OrElse Not IsPathInsideDirectory(_dsDirPath, dsLocalDirPath) Then
            Call ApplicationLog.WriteErrorLog($"Invalid PackageName:{packetInfo.PackageName} Or LastVersion:{packetInfo.LastVersion}!")
            Return False
        End If

        If Not System.IO.Directory.Exists(_dsPacketDirPath) Then
            System.IO.Directory.CreateDirectory(_dsPacketDirPath)
        End If

        If Not System.IO.Directory.Exists(dsLocalDirPath) Then
            System.IO.Directory.CreateDirectory(dsLocalDirPath)
        End If

        ' A packet left from an earlier attempt is reused. The MD5 check below deletes it if it
        ' does not match, so the next attempt downloads it again.
        If Not System.IO.File.Exists(localPacketFilePath) Then
            Call ApplicationLog.WriteTraceLog("Begin FtpDownloadFile...")
            If Not FtpDownloadFile(ftpPacketFilePath, localPacketFilePath) Then
                Call ApplicationLog.WriteErrorLog($"ftpPath:{ftpPacketFilePath},localPath:{localPacketFilePath},FtpDownloadFile Fail!")
                Return False
            End If
            Call ApplicationLog.WriteTraceLog($"ftpPath:{ftpPacketFilePath},localPath:{localPacketFilePath},FtpDownloadFile Success!")
        End If

        System.Threading.Thread.Sleep(2000)

        Call ApplicationLog.WriteTraceLog("Begin CheckDataServicePacket...")
        If Not CheckDataServicePacket(localPacketFilePath, packetInfo) Then
            Call ApplicationLog.WriteErrorLog($"CheckDataServicePacket Fail,Delete {localPacketFilePath} File!")
            Call System.IO.File.Delete(localPacketFilePath)
            Return False
        End If

        Call ApplicationLog.WriteTraceLog("CheckDataServicePacket Success!")

        System.Threading.Thread.Sleep(2000)

        Call ApplicationLog.WriteTraceLog($"Begin Uncompress {localPacketFilePath} File To {dsLocalDirPath}...")
        Try
            ' Unpacks into the folder named after the package version, so each version keeps its
            ' own copy of the files.
            Call Compress.LoadFromZip(dsLocalDirPath, localPacketFilePath)
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog($"Uncompress Fail!{ex.Message}")
            Return False
        End Try

        Call ApplicationLog.WriteTraceLog("Uncompress Success!")

        System.Threading.Thread.Sleep(2000)

        ' When the service already exists its registration is left unchanged and it is only
        ' started. Otherwise the executable named after the service inside the version folder is
        ' installed.
        If Not serviceExists Then
            Call ApplicationLog.WriteTraceLog($"Begin InstallService {dsLocalDirPath}\{_dsName}...")
            Try
                Call WinService.InstallService($"{dsLocalDirPath}\{_dsName}.exe", Nothing)
            Catch ex As Exception
                Call ApplicationLog.WriteErrorLog($"InstallService Fail,{ex.Message}")
                Return False
            End Try
        End If

        Call ApplicationLog.WriteTraceLog("InstallService Success!")

        Call ApplicationLog.WriteTraceLog("Begin StartDataService...")
        If Not WinService.StartService(_dsName) Then
            Call ApplicationLog.WriteErrorLog("StartDataService Fail!")
            Return False
        End If

        Call ApplicationLog.WriteTraceLog("StartDataService Success!")

        ' Remembered so DealServiceVersion can confirm the running service reports this version
        ' after the install.
        _lastDsVersion = packetInfo.LastVersion
        _uploaded = True
        Return True
    End Function

    ''' <summary>
    ''' Both paths are made absolute, and the base gets exactly one trailing separator so C:\Pkg
    ''' does not match C:\Pkg2\x. The length test rejects the base folder itself, and the prefix
    ''' comparison ignores case. Any path that GetFullPath cannot resolve yields False.
    ''' </summary>
    Private Function IsPathInsideDirectory(ByVal baseDirPath As String, ByVal path As String) As Boolean
        Try
            Dim fullBase As String = System.IO.Path.GetFullPath(baseDirPath).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Return fullPath.Length > fullBase.Length AndAlso fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empty versions return False, so no upgrade happens before the first heartbeat reply.
    ''' Otherwise any textual difference counts, for example 1.10 against 1.9 returns True.
    ''' </summary>
    Private Function NeedToUpdateService(ByVal localVer As String, ByVal remoteVer As String) As Boolean
        If String.IsNullOrWhiteSpace(localVer) OrElse String.IsNullOrWhiteSpace(remoteVer) Then
            Call ApplicationLog.WriteTraceLog($"Get Version Fail,LocalVer:{localVer},RemoteVer:{remoteVer}")
            Return False
        End If
        If String.Compare(localVer, remoteVer) = 0 Then
            Call ApplicationLog.WriteTraceLog($"No Need To Update DataService,LocalVer:{_dsVersion},RemoteVer:{remoteVer}")

            Return False
        End If
        Return True
    End Function

    Private Function FtpDownloadFile(ByVal ftpFilePath As String, ByVal localFilePath As String) As Boolean
        Call ApplicationLog.WriteTraceLog($"soursePath:{ftpFilePath},targetPath:{localFilePath},Begin FtpDownloadFile...")

        Try
            _ftpClient.FtpDownload(ftpFilePath, localFilePath)
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog($"Ftp DownloadFile Fail,{ex.Message}")
            Return False
        End Try

        Call ApplicationLog.WriteTraceLog("Ftp DownloadFile Success!")
        Return True
    End Function

    ''' <summary>
    ''' The comparison ignores case so upper- and lower-case hex digests match. A read error returns
    ''' False, which makes the caller delete the file.
    ''' </summary>
    Private Function CheckDataServicePacket(ByVal localFilePath As String, ByVal packetInfo As UpdatePackageInfo) As Boolean
        Try
            Dim localFileMd5 As String = Md5.GetFileMd5(localFilePath)
            Dim remoteFileMd5 As String = packetInfo.BinPackageMd5
            If String.Compare(localFileMd5, remoteFileMd5, True) <> 0 Then
                Call ApplicationLog.WriteErrorLog($"CheckDataServicePacket Fail!localMd5:{localFileMd5},remoteMd5:{remoteFileMd5}")
                Return False
            End If
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog($"CheckDataServicePacket Error:{ex.Message}")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Any exception while loading or checking the license file returns False, which stops OnStart
    ''' before any loop is queued.
    ''' </summary>
    Private Function CheckLicense() As Boolean
        Try
            Dim filePath As String = UtsRegistry.LicenseFilePath
            Call ApplicationLog.WriteInfoLog($"Begin CheckLicense,Path:{filePath}.")
            _license = New UTSModule.License.License(filePath)

            _license.CheckLicense()
            Call ApplicationLog.WriteInfoLog("CheckLicense Success.")
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog($"CheckLicense Error:{ex.Message}.")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' One heartbeat exchange: sends a GetServiceVersion request carrying this updater's own
    ''' version and returns whether the exchange completed.
    ''' </summary>
    Public Function GetServiceLocalVersion() As Boolean
        Dim param As New TaskJsonParam(TaskJsonParam.CmdNamesEnum.GetServiceVersion, _user, _usName)
        param.ServiceVersion = _usVersion

        Return ServiceCommunicator(param)
    End Function

    ''' <summary>
    ''' Static locals keep their values between calls, and the port is re-read from the registry on
    ''' each reconnect. A new client is opened only when none exists or the old one is disconnected.
    ''' </summary>
    Private Function InitTcpClient() As Boolean
        Static ip As String = "127.0.0.1"
        Static port As Integer = -1
        Try
            If _tcpClient Is Nothing OrElse Not _tcpClient.Connected Then
                port = UtsRegistry.DataServicePort
                _tcpClient = New Service.AutsTcpClient(ip, port)
                _tcpClient.Open()
                Call ApplicationLog.WriteTraceLog("InitTcpClient Success!")
            End If
        Catch ex As Exception
            Call ResetTcpConnection()
            ' The heartbeat count rises after this returns, so only the first two consecutive
            ' failures are logged, at counts 0 and 1, instead of one warning per second.
            If _serviceHeartBeatFailCount <= 1 Then
                Call ApplicationLog.WriteWarningLog($"InitTcpClient Error:{ex.Message}")
            End If
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Disposing and clearing the client makes the next InitTcpClient open a fresh connection.
    ''' </summary>
    Private Sub ResetTcpConnection()
        If _tcpClient IsNot Nothing Then
            _tcpClient.Dispose()
            _tcpClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sends the request as newline-terminated JSON and reads one reply. An empty or mismatched
    ''' reply makes CheckReplyString return Nothing, so reading CmdStatus throws inside the Try and
    ''' the call returns False. A reply with any status other than Success returns True without
    ''' updating the version.
    ''' </summary>
    Private Function ServiceCommunicator(ByVal taskParam As TaskJsonParam) As Boolean
        Dim jsonString As String

        Try
            jsonString = TaskJsonParam.SerializeToJson(taskParam) & vbCrLf
            Call _tcpClient.WriteJsonString(jsonString)
        Catch ex As Exception
            Call ApplicationLog.WriteErrorLog($"Send jsonString Error:{ex.Message}")
            Return False
        End Try

        Dim replyString As String = _tcpClient.ReadJsonString()
        Try
            Dim replyParam As TaskJsonParam = CheckReplyString(replyString, taskParam.CmdName)
            '检查Reply指令
            If replyParam.CmdStatus = TaskJsonParam.CmdStatusEnum.Success.ToString() Then
                DealFunction(replyParam)
            End If
        Catch ex As Exception
            Call ApplicationLog.WriteWarningLog($"CmdName:{taskParam.CmdName} Deal ReplyString Error:{ex.Message}")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty reply or one answering a different command, so stray replies
    ''' are not applied.
    ''' </summary>
    Private Function CheckReplyString(ByVal replyString As String, ByVal cmdName As TaskJsonParam.CmdNamesEnum) As TaskJsonParam
        If String.IsNullOrWhiteSpace(replyString) Then
            Return Nothing
        End If

        Dim replyParam As TaskJsonParam = TaskJsonParam.DeserializeFormJson(replyString)
        If replyParam.CmdName <> cmdName Then
            Return Nothing
        End If
        Return replyParam
    End Function

    ''' <summary>
    ''' Only GetServiceVersion replies change state; every other command is ignored.
    ''' </summary>
    Private Sub DealFunction(ByVal replyParam As TaskJsonParam)
        Select Case replyParam.CmdName
            Case TaskJsonParam.CmdNamesEnum.GetServiceVersion
                Call DealServiceVersion(replyParam)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Any successful version reply marks the service online again. After an install, the reported
    ''' version is compared with the installed packet's version: a match resets the upgrade failure
    ''' count and a mismatch counts one failure. _uploaded is cleared either way.
    ''' </summary>
    Private Sub DealServiceVersion(ByVal replyParam As TaskJsonParam)
        _dsVersion = replyParam.ServiceVersion
        _dsOnline = 1
        If _uploaded Then
            If String.Compare(_dsVersion, _lastDsVersion) = 0 Then
                _uploaded = False
                Call ResetUpgradeFailCount()
                Call ApplicationLog.WriteTraceLog($"Upgrade DataService To {_lastDsVersion} Success!")
            Else
                _uploaded = False
                Call UpdateUpgradeFailCount()
            End If

        End If
    End Sub
End Class
