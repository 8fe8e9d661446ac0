Namespace UTSModule.DbTableModel
    ''' <summary>The remote public database's list of data services, one row each.</summary>
    Public Class DataServiceListTable
        Public Const TableName As String = "DataServiceList"

        Public Enum ColNames
            DsIndex
            DsVersion
            DsOnline
            LastUpdateTime
            DsErrMsg
        End Enum
    End Class
End Namespace

Namespace UTSModule.DbTableModel.Manage
    ''' <summary>The latest published package of each product.</summary>
    Public Class SwUpdateTable
        Public Const TableName As String = "SwUpdate"

        Public Enum ColNamesEnum
            ProductName
            LastVersion
            PackageMd5
            PackageName
        End Enum
    End Class
End Namespace
