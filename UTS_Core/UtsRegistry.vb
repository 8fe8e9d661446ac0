Namespace UTSModule
    ''' <summary>
    ''' The suite's settings, one value each under HKEY_LOCAL_MACHINE\SOFTWARE\UTS.
    ''' </summary>
    Public Class UtsRegistry
        Private Const KeyPath As String = "SOFTWARE\UTS"

        ''' <summary>
        ''' Opens and closes the key for each read: Mono's registry caches a key while any handle to it is
        ''' open, and would not see what another process or AppDomain (WinService's installer) wrote since.
        ''' </summary>
        Private Shared Function GetValue(name As String, Optional keyPath As String = UtsRegistry.KeyPath) As String
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
                Return CStr(key?.GetValue(name))
            End Using
        End Function

        Public Shared ReadOnly Property RootPath As String
            Get
                Return GetValue(NameOf(RootPath))
            End Get
        End Property

        Public Shared ReadOnly Property DataServiceName As String
            Get
                Return GetValue(NameOf(DataServiceName))
            End Get
        End Property

        Public Shared ReadOnly Property DataServiceIndex As String
            Get
                Return GetValue(NameOf(DataServiceIndex))
            End Get
        End Property

        Public Shared ReadOnly Property DataServicePort As Integer
            Get
                Return CInt(GetValue(NameOf(DataServicePort)))
            End Get
        End Property

        Public Shared ReadOnly Property FtpHost As String
            Get
                Return GetValue(NameOf(FtpHost))
            End Get
        End Property

        Public Shared ReadOnly Property DbHost As String
            Get
                Return GetValue(NameOf(DbHost))
            End Get
        End Property

        Public Shared ReadOnly Property LicenseFilePath As String
            Get
                Return GetValue(NameOf(LicenseFilePath))
            End Get
        End Property

        Public Shared ReadOnly Property UpdateServiceDirPath As String
            Get
                Return GetValue(NameOf(UpdateServiceDirPath))
            End Get
        End Property

        Public Shared Property UpdateServiceVersion As String
            Get
                Return GetValue(NameOf(UpdateServiceVersion))
            End Get
            Set(value As String)
                Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyPath)
                    key.SetValue(NameOf(UpdateServiceVersion), value)
                    key.Flush()
                End Using
            End Set
        End Property

        ''' <summary>
        ''' The installed data service's exe: the ImagePath that the service's registration keeps, without quotes.
        ''' </summary>
        Public Shared ReadOnly Property DataServiceFilePath As String
            Get
                Return GetValue("ImagePath", $"SYSTEM\CurrentControlSet\Services\{DataServiceName}")?.Trim(""""c)
            End Get
        End Property
    End Class
End Namespace
