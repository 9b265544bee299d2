' Lists texture instances in a filterable collection. The constructor wraps each instance in an
' InstanceViewModel and hands them to the base class. CreateDetail uses the resolver kept from the
' constructor to build an initialized InstanceDetailViewModel for an item.
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Textures
Public Class InstanceCollectionViewModel
    Inherits FilteredCollectionViewModelBase(Of InstanceViewModel, InstanceDetailViewModel)

    Private _externalStorageResolver As IExternalStorageResolver

#Region " Constructors & destructor "
    Public Sub New(instances As IEnumerable(Of IReadOnlyTextureInstance), externalStorageResolver As IExternalStorageResolver, game As IGame)
        If instances Is Nothing Then Throw New ArgumentNullException("instances")
        If externalStorageResolver Is Nothing Then Throw New ArgumentNullException("externalStorageResolver")

        _externalStorageResolver = externalStorageResolver

        ' Sorting is by the view model's Name, which is the package's relative path. The query is
        ' turned into an array before loading.
        LoadItems((From x In instances Select vm = New InstanceViewModel(x) Order By vm.Name).ToArray)
    End Sub
#End Region

#Region " FilteredCollectionViewModelBase "
    Protected Overrides Function IsFiltered(item As InstanceViewModel, searchFilter As String) As Boolean
        ' This returns True for every item, whatever the search text.
        Return True
    End Function

    Protected Overrides Function CreateDetail(item As InstanceViewModel) As InstanceDetailViewModel
        Dim result As New InstanceDetailViewModel(item.Instance, _externalStorageResolver)
        ' The detail is initialized here, before it is returned.
        result.Initialize()
        Return result
    End Function

    Protected Overrides Sub OnDispose()
        _externalStorageResolver = Nothing

        MyBase.OnDispose()
    End Sub
#End Region

End Class
End Namespace
