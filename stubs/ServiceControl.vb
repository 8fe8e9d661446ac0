' Stand-in for Windows' service control manager, which Linux lacks: Mono's ServiceController throws
' NotImplementedException and Mono's AssemblyInstaller runs none of the target's installers. It is
' compiled into the update service only when not building on Windows (see src/AUTSUpdateService.vbproj);
' in the root namespace, WinService binds these classes ahead of the System ones. A service is
' registered where Windows keeps it, the ImagePath under HKLM\SYSTEM\CurrentControlSet\Services\<name>,
' and runs under Debian's mono-service, whose lock file keeps its process id while it runs. Mono's
' registry keeps key names in lower case, so the key also keeps the service's name as a value.

''' <summary>Registers or removes the services that an assembly's [RunInstaller(True)] installers name.</summary>
Public Class AssemblyInstaller
    Inherits MarshalByRefObject
    Implements IDisposable

    Public Property UseNewContext As Boolean
    Public Property Path As String

    Public Sub Install(savedState As IDictionary)
        For Each name As String In ServiceNames()
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceController.KeyPath(name))
                key.SetValue("ImagePath", Path)
                key.SetValue("ServiceName", name)
                key.Flush()
            End Using
        Next
    End Sub

    Public Sub Commit(savedState As IDictionary)
    End Sub

    ''' <summary>Stops each service that runs, then removes it.</summary>
    Public Sub Uninstall(savedState As IDictionary)
        For Each name As String In ServiceNames()
            Using sc As New ServiceController(name)
                If sc.Status = ServiceControllerStatus.Running Then sc.Stop()
                For i As Integer = 1 To 100
                    If sc.Status = ServiceControllerStatus.Stopped Then Exit For
                    Thread.Sleep(100)
                Next
            End Using
            Registry.LocalMachine.DeleteSubKeyTree(ServiceController.KeyPath(name), False)
        Next
    End Sub

    Private Function ServiceNames() As List(Of String)
        Dim names As New List(Of String)
        For Each type As Type In Reflection.Assembly.LoadFrom(Path).GetTypes()
            Dim runInstaller = CType(System.Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If runInstaller IsNot Nothing AndAlso runInstaller.RunInstaller Then
                Dim installer = CType(Activator.CreateInstance(type), Configuration.Install.Installer)
                names.AddRange(installer.Installers.OfType(Of ServiceInstaller)().Select(Function(si) si.ServiceName))
            End If
        Next
        Return names
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>One registered service: its state, and starting or stopping it under mono-service.</summary>
Public Class ServiceController
    Implements IDisposable

    Friend Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"

    Public Sub New(name As String)
        ServiceName = name
    End Sub

    Public ReadOnly Property ServiceName As String

    Friend Shared Function KeyPath(name As String) As String
        Return $"{ServicesKey}\{name}"
    End Function

    ''' <summary>Opens and closes the key for each read, since Mono's registry caches a key while it is open.</summary>
    Private Shared Function ReadValue(name As String, valueName As String) As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath(name))
            Return CStr(key?.GetValue(valueName))
        End Using
    End Function

    Public Shared Function GetServices() As ServiceController()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If key Is Nothing Then Return {}
            Return key.GetSubKeyNames().Select(Function(name) New ServiceController(If(ReadValue(name, "ServiceName"), name))).ToArray()
        End Using
    End Function

    Private ReadOnly Property ImagePath As String
        Get
            Dim value As String = ReadValue(ServiceName, "ImagePath")
            If value Is Nothing Then Throw New InvalidOperationException($"Service {ServiceName} was not found on computer '.'.")
            Return value.Trim(""""c)
        End Get
    End Property

    Private ReadOnly Property LockFile As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), ServiceName & ".lock")
        End Get
    End Property

    ''' <summary>
    ''' Running while the process in the lock file lives; StartPending while mono-service has made the
    ''' lock file but not yet written its process id; Stopped otherwise (mono-service removes the lock
    ''' file when it ends). An ended process that nobody reaps stays as a zombie, state "Z".
    ''' </summary>
    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Dim exePath As String = ImagePath ' throws for a service that is not registered
            If Not File.Exists(LockFile) Then Return ServiceControllerStatus.Stopped
            Dim pid As String = File.ReadAllText(LockFile).Trim()
            If pid = "" Then Return ServiceControllerStatus.StartPending
            Dim statPath As String = $"/proc/{pid}/stat"
            If File.Exists(statPath) AndAlso File.ReadAllText(statPath).Split(")"c).Last().Trim()(0) <> "Z"c Then
                Return ServiceControllerStatus.Running
            End If
            Return ServiceControllerStatus.Stopped
        End Get
    End Property

    ''' <summary>Runs the ImagePath under mono-service from its folder, and waits until it runs.</summary>
    Public Sub Start()
        Dim exePath As String = ImagePath
        If Not File.Exists(exePath) Then Throw New InvalidOperationException($"Cannot start service {ServiceName}: {exePath} is missing.")
        ' mono-service will not start beside a lock file, even one left by a process that was killed.
        If Status = ServiceControllerStatus.Stopped Then File.Delete(LockFile)
        Dim info As New ProcessStartInfo("mono-service", $"-l:{LockFile} {IO.Path.GetFileName(exePath)}") With {
            .WorkingDirectory = IO.Path.GetDirectoryName(exePath), .UseShellExecute = False}
        Process.Start(info).WaitForExit()
        For i As Integer = 1 To 100
            If Status = ServiceControllerStatus.Running Then Return
            Thread.Sleep(100)
        Next
        Throw New InvalidOperationException($"Cannot start service {ServiceName}.")
    End Sub

    ''' <summary>Sends SIGTERM, on which mono-service runs the service's OnStop and ends.</summary>
    Public Sub [Stop]()
        Process.Start("kill", $"-TERM {File.ReadAllText(LockFile).Trim()}").WaitForExit()
    End Sub

    Public Sub Refresh()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
