' Builds the adapters that wrap raw package records (names, export and import entries, object
' references), and for each export it picks which object adapter class handles its data. The
' factory holds one package and an optional descriptor set. It passes the package and itself into
' the export and import adapters, so they can call back here later to build their own name and
' reference adapters. CreateObjectAdapter reads the export's ClassName and GroupPath, so both must
' resolve before it is called.
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.Packages

Namespace Adapters
  Public Class AdapterFactory
    Implements IAdapterFactory

    ''' <summary>
    ''' Required, and the constructor rejects Nothing; every adapter created here works against this
    ''' one package.
    ''' </summary>
    Private ReadOnly _package As IPackageAdapter
    ''' <summary>
    ''' May be Nothing; GetDescriptor then returns Nothing and every object adapter gets no
    ''' descriptor.
    ''' </summary>
    Private ReadOnly _objectDescriptors As ObjectDescriptors.IObjectDescriptors

    Public Sub New(package As IPackageAdapter, objectDescriptors As ObjectDescriptors.IObjectDescriptors)
      If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

      _package = package
      _objectDescriptors = objectDescriptors
    End Sub

    Public ReadOnly Property Package As IPackageAdapter Implements IAdapterFactory.Package
      Get
        Return _package
      End Get
    End Property

    Public Function CreateNameAdapter(name As UNameIndex) As INameAdapter Implements IAdapterFactory.CreateNameAdapter
      Return New NameAdapter(_package.Names, name)
    End Function

    Public Function CreateObjectExportAdapter(value As FObjectExport, packageIdRemapping As GameProfiles.IdRemappings.IPackageRemapping, index As Integer) As IObjectExportAdapter Implements IAdapterFactory.CreateObjectExportAdapter
      ' Me is passed so the export adapter builds its group and name adapters through this same
      ' factory.
      Return New ObjectExportAdapter(_package, Me, value, packageIdRemapping, index)
    End Function

    Public Function CreateObjectImportAdapter(value As FObjectImport) As IObjectImportAdapter Implements IAdapterFactory.CreateObjectImportAdapter
      Return New ObjectImportAdapter(_package, Me, value)
    End Function

    Public Function CreateObjectReferenceAdapter(value As UObjectReference) As IObjectReferenceAdapter Implements IAdapterFactory.CreateObjectReferenceAdapter
      Return New ObjectReferenceAdapter(_package, value)
    End Function

    ''' <summary>
    ''' Branches are tried in order and the first match wins. Texture2D always gets its dedicated
    ''' adapter. Mesh and material classes also need the profile to flag support, or
    ''' forceLoadDedicatedAdapter to be True. In every branch, an export whose GroupPath equals that
    ''' class's default group path falls through to the generic ObjectAdapter. For example, a
    ''' StaticMesh at the default static mesh path still gets ObjectAdapter even when support is on.
    ''' </summary>
    Public Function CreateObjectAdapter(objectExport As IObjectExportAdapter, forceLoadDedicatedAdapter As Boolean) As Adapters.Objects.IObjectAdapter Implements IAdapterFactory.CreateObjectAdapter
      Dim descriptor As ObjectDescriptors.IObjectDescriptor = GetDescriptor(objectExport)
      Dim objectAdapter As Objects.IObjectAdapter = Nothing
      If objectExport.ClassName = UConstants.Texture2D AndAlso objectExport.GroupPath <> UConstants.DefaultTexture2DGroupPath Then
        objectAdapter = New Objects.Textures.Texture2DAdapter(_package, Me, descriptor, objectExport)
      ElseIf objectExport.ClassName = UConstants.StaticMesh AndAlso
        (_package.Profile.Mesh.StaticMesh.IsSupported OrElse forceLoadDedicatedAdapter) AndAlso
        objectExport.GroupPath <> UConstants.DefaultStaticMeshGroupPath Then
        objectAdapter = New Objects.Meshes.StaticMeshAdapter(_package, Me, descriptor, objectExport)
      ElseIf UConstants.SkeletalMeshClasses.Contains(objectExport.ClassName) AndAlso
        (_package.Profile.Mesh.SkeletalMesh.IsSupported OrElse forceLoadDedicatedAdapter) AndAlso
        (Not UConstants.DefaultSkeletalMeshGroupPaths.Contains(objectExport.GroupPath)) Then
        objectAdapter = New Objects.Meshes.SkeletalMeshAdapter(_package, Me, descriptor, objectExport)
      ElseIf objectExport.ClassName = UConstants.Material AndAlso
        (_package.Profile.Material.IsSupported OrElse forceLoadDedicatedAdapter) AndAlso
        objectExport.GroupPath <> UConstants.DefaultMaterialGroupPath Then
        objectAdapter = New Materials.MaterialAdapter(_package, Me, descriptor, objectExport)
      ElseIf objectExport.ClassName = UConstants.MaterialInstanceConstant AndAlso
        (_package.Profile.MaterialInstanceConstant.IsSupported OrElse forceLoadDedicatedAdapter) AndAlso
        objectExport.GroupPath <> UConstants.DefaultMaterialInstanceConstantGroupPath Then
        objectAdapter = New Materials.MaterialInstanceConstantAdapter(_package, Me, descriptor, objectExport)
      Else
        objectAdapter = New Objects.ObjectAdapter(_package, Me, descriptor, objectExport)
      End If

      Return objectAdapter
    End Function

    ''' <summary>
    ''' Descriptors are looked up by class name only, so all exports of one class share a
    ''' descriptor.
    ''' </summary>
    Private Function GetDescriptor(objectExport As IObjectExportAdapter) As ObjectDescriptors.IObjectDescriptor
      If _objectDescriptors Is Nothing Then Return Nothing
      Return _objectDescriptors.GetDescriptor(objectExport.ClassName)
    End Function
  End Class
End Namespace
