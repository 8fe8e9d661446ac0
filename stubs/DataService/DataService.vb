' Stand-in for the suite's data service, which is another program and not part of this repository.
' It gives the update service something to watch, install, start and upgrade here: a service run by
' Debian's mono-service that answers each TaskJsonParam line on 127.0.0.1:DataServicePort, a
' GetServiceVersion with its own version and anything else with Fail.
Public Class DataService
    Inherits ServiceBase

    Private _listener As TcpListener

    Public Sub New()
        ServiceName = GetType(DataService).Assembly.GetName().Name
    End Sub

    Shared Sub Main()
        ServiceBase.Run(New DataService)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        _listener = New TcpListener(IPAddress.Loopback, UtsRegistry.DataServicePort)
        _listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        _listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            While True
                ThreadPool.QueueUserWorkItem(AddressOf Serve, _listener.AcceptTcpClient())
            End While
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(state As Object)
        Try
            Using client As TcpClient = CType(state, TcpClient), reader As New StreamReader(client.GetStream()),
                  writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim param As TaskJsonParam = TaskJsonParam.DeserializeFormJson(line)
                    If param.CmdName = TaskJsonParam.CmdNamesEnum.GetServiceVersion Then
                        param.CmdStatus = TaskJsonParam.CmdStatusEnum.Success.ToString()
                        param.ServiceVersion = My.Application.Info.Version.ToString()
                    Else
                        param.CmdStatus = TaskJsonParam.CmdStatusEnum.Fail.ToString()
                    End If
                    writer.WriteLine(TaskJsonParam.SerializeToJson(param))
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As Exception
            ' A client that drops or sends what is not a command loses its connection, not the service.
        End Try
    End Sub
End Class

''' <summary>The installer that a Windows service carries, naming the service to register.</summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        Installers.Add(New ServiceProcessInstaller With {.Account = ServiceAccount.LocalSystem})
        Installers.Add(New ServiceInstaller With {.ServiceName = GetType(ProjectInstaller).Assembly.GetName().Name})
    End Sub
End Class
