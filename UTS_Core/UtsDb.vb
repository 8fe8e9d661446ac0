Namespace UTSModule.DbConnect
    ''' <summary>Where the remote database is: its type, connection string and public database.</summary>
    Public Class UtsDb
        Public Shared Property RemoteDbType As Database.DbExecutor.DbTypeEnum
        Public Shared Property RemoteConnString As String
        Public Shared Property RemotePublicDb As String

        ''' <summary>The host comes from the registry; port, user and password from the licence.</summary>
        Public Shared Sub InitConnectParams(license As License.License)
            RemoteDbType = Database.DbExecutor.DbTypeEnum.MySql
            RemoteConnString = New MySqlConnectionStringBuilder With {
                .Server = UtsRegistry.DbHost, .Port = CUInt(license.DbPort), .UserID = license.DbUser, .Password = license.DbPwd
            }.ConnectionString
            RemotePublicDb = "uts_public"
        End Sub
    End Class

    Public Class DbConnector
        Public Shared Function CanConnectToRemote() As Boolean
            Try
                Using db As New Database.DbExecutor(UtsDb.RemoteDbType, UtsDb.RemoteConnString)
                    db.Open()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
