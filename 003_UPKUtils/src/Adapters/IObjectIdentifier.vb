' Identifies an object by a string id and names, derives a full path and file names from it, and
' checks it against package external storage given either a loaded package adapter or an external
' package.
Imports UPK.Utils.ExternalStorages.Packages

Namespace Adapters
    Public Interface IObjectIdentifier
        ReadOnly Property Id As String
        ReadOnly Property ObjectName As String
        ReadOnly Property ObjectLowerCaseName As String
        ReadOnly Property RootGroupName As String
        ReadOnly Property CanHavePackageExternalStorage As Boolean
        Sub Remap(suffix As Integer)
        Function GetProxyId() As String
        Function GetFullPath() As String
        Function GetFileName(suffix As String, extension As String) As String
        ''' <summary>
        ''' This overload of GetFileName takes no suffix.
        ''' </summary>
        Function GetFileName(extension As String) As String
        Function GetIsExternalStorageMatch(package As IPackageAdapter, checkTexture As Boolean) As Boolean
        Function GetIsExternalStorageMatch(package As IExternalPackage, checkTexture As Boolean) As Boolean
        Function GetIsExternalStorageCandidate(objectId As IGlobalObjectIdentifier) As Boolean
    End Interface
End Namespace
