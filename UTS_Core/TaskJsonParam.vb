Namespace UTSModule.Service
    ''' <summary>A command between the suite's services, and its reply: one JSON object a line.</summary>
    Public Class TaskJsonParam
        Public Enum CmdNamesEnum
            GetServiceVersion
        End Enum

        Public Enum CmdStatusEnum
            Success
            Fail
        End Enum

        Public Sub New(cmdName As CmdNamesEnum, user As String, serviceName As String)
            Me.CmdName = cmdName
            Me.User = user
            Me.ServiceName = serviceName
        End Sub

        Public Property CmdName As CmdNamesEnum
        Public Property User As String
        Public Property ServiceName As String
        ''' <summary>The text of a CmdStatusEnum member, set in a reply.</summary>
        Public Property CmdStatus As String
        Public Property ServiceVersion As String

        Public Shared Function SerializeToJson(param As TaskJsonParam) As String
            Return JsonConvert.SerializeObject(param, Formatting.None)
        End Function

        Public Shared Function DeserializeFormJson(jsonString As String) As TaskJsonParam
            Return JsonConvert.DeserializeObject(Of TaskJsonParam)(jsonString)
        End Function
    End Class
End Namespace
