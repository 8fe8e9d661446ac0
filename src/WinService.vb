Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Static helpers that wrap ServiceController and AssemblyInstaller; every method takes a service
''' name or an assembly path and shares no state between calls.
''' </summary>
Public Class WinService

    ''' <summary>
    ''' 服务状态
    ''' </summary>
    Public Enum ServiceStatusEnum
        ''' <summary>
        ''' 未知
        ''' </summary>
        <Description("未知")> Unknown = 0

        ''' <summary>
        ''' 不存在
        ''' </summary>
        <Description("不存在")> Nonentity = 1

        ''' <summary>
        ''' 已存在
        ''' </summary>
        <Description("已存在")> Exists = 2

        ''' <summary>
        ''' 停止中
        ''' </summary>
        <Description("停止中")> StopPending = 3

        ''' <summary>
        ''' 已停止
        ''' </summary>
        <Description("已停止")> Stopped = 4

        ''' <summary>
        ''' 启动中
        ''' </summary>
        <Description("启动中")> StartPending = 5

        ''' <summary>
        ''' 已启动
        ''' </summary>
        <Description("已启动")> Started = 6
    End Enum

    ''' <summary>
    ''' Looks up the enum member's field by its name and returns the text of its Description
    ''' attribute, or the member name if it has none. For example, ServiceStatusEnum.Started gives
    ''' "已启动". The value must be a named member: for a number with no member, ToString yields
    ''' digits, GetField finds no field and fieldInfo is Nothing.
    ''' </summary>
    Public Shared Function GetEnumDescription(enumValue As [Enum]) As String
        Dim fieldInfo = enumValue.GetType().GetField(enumValue.ToString())
        Dim attributes = DirectCast(fieldInfo.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return enumValue.ToString()
        End If
    End Function

    ''' <summary>
    ''' 检查服务是否存在
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <returns></returns>
    Public Shared Function ServicesExists(serviceName As String) As Boolean
        ' Matches on ServiceName only, so passing a display name gives False.
        Dim serviceList As ServiceController() = ServiceController.GetServices()
        For Each controller As ServiceController In serviceList
            If controller.ServiceName = serviceName Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 获取服务状态
    ''' </summary>
    ''' <param name="serviceName">服务名</param>
    ''' <returns></returns>
    Public Shared Function ServicesStatus(serviceName As String) As ServiceStatusEnum
        Try
            ' Checking existence first lets a missing service report Nonentity instead of falling
            ' into the ServiceController error path.
            If ServicesExists(serviceName) Then
                ' Kept as the result if reading Status below throws, so a service that exists but
                ' can't be queried reports Exists.
                Dim status As ServiceStatusEnum = ServiceStatusEnum.Exists
                Try
                    Using service As New ServiceController(serviceName)
                        If service.Status = ServiceControllerStatus.Running Then
                            status = ServiceStatusEnum.Started
                        ElseIf service.Status = ServiceControllerStatus.StartPending OrElse service.Status = ServiceControllerStatus.ContinuePending Then
                            status = ServiceStatusEnum.StartPending
                        ElseIf service.Status = ServiceControllerStatus.StopPending OrElse service.Status = ServiceControllerStatus.PausePending Then
                            status = ServiceStatusEnum.StopPending
                        Else
                            status = ServiceStatusEnum.Stopped
                        End If
                    End Using
                Catch ex As Exception
                    ApplicationLog.WriteErrorLog(String.Format("ServicesStatus Error:{0}", ex.Message))
                End Try
                Return status
            Else
                Return ServiceStatusEnum.Nonentity
            End If
        Catch ex As Exception
            ' Reached when the service list itself can't be read; the caller gets Unknown instead
            ' of an exception.
            ApplicationLog.WriteErrorLog(String.Format("Check ServicesStatus Error:{0}", ex.Message))
            Return ServiceStatusEnum.Unknown
        End Try
    End Function

    ''' <summary>
    ''' 安装服务
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <param name="savedState"></param>
    ''' <remarks></remarks>
    Public Shared Sub InstallService(ByVal filePath As String, ByVal savedState As IDictionary)
        ' The installer runs in a separate AppDomain so the service assembly loads there, and
        ' unloading the domain afterwards releases it from this process.
        Dim newDomain As AppDomain = AppDomain.CreateDomain("MyDomain")
        Try
            Dim assemblyFullName As String = GetType(AssemblyInstaller).Assembly.FullName
            Dim assemblyInstallerFullName As String = GetType(AssemblyInstaller).FullName
            ' Adds a reference to the System.Configuration.Install assembly
            Using managedInstaller = DirectCast(newDomain.CreateInstanceAndUnwrap(assemblyFullName, assemblyInstallerFullName), AssemblyInstaller)
                ' Gives this run its own install context rather than reusing a previous one.
                managedInstaller.UseNewContext = True
                managedInstaller.Path = filePath
                ' Install fills savedState, and Commit then reads the same dictionary, so both
                ' calls must get the same object in this order.
                managedInstaller.Install(savedState)
                managedInstaller.Commit(savedState)
                managedInstaller.Dispose()
            End Using
            AppDomain.Unload(newDomain)
            GC.Collect()
        Catch ex As Exception
            ' The domain is unloaded on failure too, and Throw rethrows the original exception to
            ' the caller.
            AppDomain.Unload(newDomain)
            GC.Collect()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 卸载服务
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <param name="savedState"></param>
    ''' <remarks></remarks>
    Public Shared Sub UnInstallService(ByVal filePath As String, ByVal savedState As IDictionary)
        ' Same separate-domain pattern as InstallService, so the assembly is unloaded once the
        ' uninstall finishes.
        Dim newDomain As AppDomain = AppDomain.CreateDomain("MyDomain")
        Try
            Dim assemblyFullName As String = GetType(AssemblyInstaller).Assembly.FullName
            Dim assemblyInstallerFullName As String = GetType(AssemblyInstaller).FullName
            ' Adds a reference to the System.Configuration.Install assembly
            Using managedInstaller = DirectCast(newDomain.CreateInstanceAndUnwrap(assemblyFullName, assemblyInstallerFullName), AssemblyInstaller)
                managedInstaller.UseNewContext = True
                managedInstaller.Path = filePath
                ' Unlike InstallService, no Commit follows; savedState is passed straight to
                ' Uninstall.
                managedInstaller.Uninstall(savedState)
                managedInstaller.Dispose()
            End Using
            AppDomain.Unload(newDomain)
            GC.Collect()
        Catch ex As Exception
            AppDomain.Unload(newDomain)
            GC.Collect()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 测试服务状态
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <returns></returns>
    Public Shared Function TestingServicesStatus(serviceName As String) As Boolean
        Using sc As New ServiceController(serviceName)
            Try
                ' True for any state other than Stopped, so Paused and the pending states also count
                ' as true. A missing service makes Status throw.
                Return sc.Status <> ServiceControllerStatus.Stopped
            Catch ex As Exception
                ' Only the message is carried over into a plain Exception, so callers can't tell the
                ' original exception type.
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' 启动服务
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <returns></returns>
    Public Shared Function StartService(serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                ' Start is skipped when the service is already running or heading there. Otherwise
                ' Start is called, and the method returns without waiting for Running.
                If Not (sc.Status = ServiceControllerStatus.Running OrElse sc.Status = ServiceControllerStatus.StartPending OrElse sc.Status = ServiceControllerStatus.ContinuePending) Then
                    sc.Start()
                End If
            End Using
        Catch ex As Exception
            ' Any failure, such as a missing service, is logged and reported as False instead of
            ' being thrown.
            ApplicationLog.WriteErrorLog(String.Format("StartService Error:{0}", ex.Message))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 停止服务
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <returns></returns>
    Public Shared Function StopService(serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                ' The condition reduces to Running, StartPending or ContinuePending; only then is
                ' Stop called. Stopped, StopPending and Paused services are left as they are, and
                ' the method still returns True.
                If Not (sc.Status <> ServiceControllerStatus.Running AndAlso sc.Status <> ServiceControllerStatus.StartPending) OrElse sc.Status = ServiceControllerStatus.ContinuePending Then
                    sc.[Stop]()
                End If
            End Using
        Catch ex As Exception
            ApplicationLog.WriteErrorLog(String.Format("StopService Error:{0}", ex.Message))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 重启服务
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <returns></returns>
    Public Shared Function RestartService(serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                ' Same condition as StopService. A service that is already stopped skips the Stop
                ' and goes straight to Start below.
                If Not (sc.Status <> ServiceControllerStatus.Running AndAlso sc.Status <> ServiceControllerStatus.StartPending) OrElse sc.Status = ServiceControllerStatus.ContinuePending Then
                    sc.[Stop]()
                    ' Status is only updated by Refresh, so the loop refreshes and checks again
                    ' every 20 ms until the service leaves Running and StopPending, or gives up
                    ' after 30 s.
                    Dim stopDeadline As DateTime = DateTime.Now.AddSeconds(30)
                    While sc.Status = ServiceControllerStatus.Running OrElse sc.Status = ServiceControllerStatus.StopPending
                        If DateTime.Now > stopDeadline Then Throw New System.TimeoutException($"Service {serviceName} did not stop within 30 s.")
                        sc.Refresh()
                        Thread.Sleep(20)
                    End While
                End If
                ' Start is called whether or not Stop was issued, after a 100 ms pause.
                Thread.Sleep(100)
                sc.Start()
            End Using
        Catch ex As Exception
            ' A failure at any step, including a Start refused because of the current state, is
            ' logged and returned as False.
            ApplicationLog.WriteErrorLog(String.Format("RestartService:{0}", ex.Message))
            Return False
        End Try
        Return True
    End Function

End Class
