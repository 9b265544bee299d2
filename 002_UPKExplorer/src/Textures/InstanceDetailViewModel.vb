' Detail view for one texture instance. It reuses MipmapsViewModel and adds two read-only values
' captured at construction: the instance Id and the relative path of its package.
Imports UPK.Explorer.Repositories
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages

Namespace Textures
Public Class InstanceDetailViewModel
    Inherits MipmapsViewModel

    Private _TextureId As String
    Private _PackageName As String

#Region " Constructors & destructor "
    Public Sub New(instance As IReadOnlyTextureInstance, resolver As IExternalStorageResolver)
        ' True is the value MainViewModel passes as this third argument only for cubemap textures.
        MyBase.New(instance, resolver, True)

        _PackageName = instance.Package.RelativePathFileName
        _TextureId = instance.Id
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property TextureId As String
        Get
            Return _TextureId
        End Get
    End Property

    Public ReadOnly Property PackageName As String
        Get
            Return _PackageName
        End Get
    End Property
#End Region

End Class
End Namespace
