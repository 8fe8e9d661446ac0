''' <summary>
''' Plain data holder: public read-write auto-properties with no validation or defaults beyond
''' the type defaults.
''' </summary>
Public Class UpdatePackageInfo


    Public Property SoftwareID As Integer
    Public Property SoftwareName As String

    ''' <summary>
    ''' Held as free text, so no version format is enforced here.
    ''' </summary>
    Public Property LastVersion As String
    Public Property BinPackageMd5 As String
    Public Property PackageName As String
    Public Property ReleaseDate As DateTime

End Class
