' Concrete mesh section view model that passes its index, section adapter, external storage
' resolver, center point and scale unchanged to MeshSectionViewModelBase and adds no members of
' its own.
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages

Namespace Meshes.Renders

  Public Class MeshSectionViewModel
    Inherits MeshSectionViewModelBase

#Region "Constructors"
    Public Sub New(index As Integer, meshSection As IMeshSectionAdapter, externalStorageResolver As IExternalStorageResolver, center As System.Windows.Media.Media3D.Point3D, scale As Single)
      MyBase.New(index, meshSection, externalStorageResolver, center, scale)
    End Sub
#End Region

#Region "Properties"
#End Region

#Region "Public Methods"
#End Region

#Region "Private Methods"
#End Region

#Region "Overrides"
#End Region

  End Class

End Namespace
