' Declares a package folder of a game component: a root path with optional subdirectories, two TFC
' paths with dedicated-folder flags, and a custom TFC index range. Initialize binds it to its
' component, and its methods list its directories under a game directory and match relative paths.
Namespace GameProfiles
    Public Interface IPackageFolder

#Region "Properties"
        ReadOnly Property GameComponent As IGameComponent

        ReadOnly Property RootPath As String
        ReadOnly Property IncludeSubDirectories As Boolean
        ReadOnly Property TFCPath As String
        ReadOnly Property TFCPath2 As String

        ReadOnly Property CustomTFCStartIndex As Integer
        ReadOnly Property CustomTFCEndIndex As Integer
        ReadOnly Property HasDedicatedTFCFolder As Boolean
        ReadOnly Property HasDedicatedTFC2Folder As Boolean
#End Region


#Region "Methods"
        Sub Initialize(gameComponent As IGameComponent)
        Function GetAllDirectories(gameDir As System.IO.DirectoryInfo) As IEnumerable(Of System.IO.DirectoryInfo)
        Function ContainsRelativePath(relativePath As String) As Boolean
#End Region

    End Interface
End Namespace
