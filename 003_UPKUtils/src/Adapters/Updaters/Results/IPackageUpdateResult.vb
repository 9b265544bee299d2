' Declares a package update result with the package name, all texture results, and a method that
' returns the results for given object names.
Namespace Adapters.Updaters.Results
    Public Interface IPackageUpdateResult

#Region "Properties"
        ReadOnly Property PackageName As String
        ReadOnly Property TextureUpdateResults As IEnumerable(Of ITextureUpdateResult)
#End Region

#Region "Methods"
        Function GetTextureUpdateResults(objectNames As IEnumerable(Of String)) As IEnumerable(Of ITextureUpdateResult)
#End Region

    End Interface
End Namespace
