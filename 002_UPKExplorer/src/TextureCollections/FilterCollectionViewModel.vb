' Builds groups of checkable texture filters for one criterion (texture type, pixel format or
' storage) and answers whether a texture is filtered out. Each shared factory creates an instance
' over the full texture set and makes FilterViewModel objects through CreateFilter. For each group
' it adds a FilterTitleViewModel and then the group's filters, so Items holds titles and filters
' in display order. AddFilter subscribes to each filter's PropertyChanged, and a change of
' IsChecked is re-raised as Updated.
Imports System.ComponentModel
Imports UPK.Explorer.Textures
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.GameProfiles

Namespace TextureCollections
  Public Class FilterCollectionViewModel
    Inherits ViewModelBase

#Region "Fields"

    ''' <summary>
    ''' Full texture set given to every filter at creation; the factories scan this same sequence to
    ''' decide which filters exist.
    ''' </summary>
    Private _textures As IEnumerable(Of IFilteredTexture)
    ''' <summary>
    ''' Filters only. IsFiltered and UpdateFilteredCount consult this list, and OnDispose uses it to
    ''' unsubscribe.
    ''' </summary>
    Private _filters As New List(Of FilterViewModel)
    ''' <summary>
    ''' Display list that mixes titles and filters in the order they are added. AddTitle runs before
    ''' AddFilters for each group, so a title sits above its own filters.
    ''' </summary>
    Private _items As New List(Of ViewModelBase)

#End Region

#Region "Constructors"

    Public Sub New(textures As IEnumerable(Of IFilteredTexture))
      MyBase.New()

      ' Null is rejected here, so every filter created later receives a non-null texture set.
      If textures Is Nothing Then Throw New ArgumentNullException(NameOf(textures))

      _textures = textures
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised when any owned filter reports a change to IsChecked. Changes to other properties are
    ''' ignored.
    ''' </summary>
    Public Event Updated As EventHandler

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the live list, not a copy; after disposal it returns Nothing.
    ''' </summary>
    Public ReadOnly Property Items As IEnumerable(Of ViewModelBase)
      Get
        Return _items
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' True as soon as one filter reports the texture as filtered. With no filters at all, the
    ''' result is False.
    ''' </summary>
    Public Function IsFiltered(vm As IFilteredTexture) As Boolean
      Return _filters.Any(Function(x) x.IsFiltered(vm))
    End Function

    ''' <summary>
    ''' Every filter gets the same subset and recomputes its own count from it.
    ''' </summary>
    Public Sub UpdateFilteredCount(filteredTextures As IEnumerable(Of IFilteredTexture))
      _filters.ForEach(Sub(x) x.UpdateFilteredCount(filteredTextures))
    End Sub

    Public Shared Function CreateTypeFilter(gameComponent As IGameComponent, allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
      ' One filter per distinct texture type, in ascending order; for example, types 3, 9, 3, 1
      ' yield filters 1, 3, 9.
      Dim typesOfTextures = allTextures.Select(Function(x) x.TextureType).Distinct.OrderBy(Function(x) x).ToArray()

      Dim viewModel As New FilterCollectionViewModel(allTextures)
      Dim filterVMs As New List(Of FilterViewModel)

      For Each type In typesOfTextures
        ' Types 9 and 10 start unchecked with the Errors style. Every other type starts checked
        ' with the Default style.
        Dim filterVM As FilterViewModel =
          viewModel.CreateFilter(type.ToString(),
                                 Function(x) x.TextureType = type,
                                 type <> 9 AndAlso type <> 10,
                                 If(type = 9 OrElse
                                    type = 10,
                                    FilterType.Errors,
                                    FilterType.Default))

        filterVMs.Add(filterVM)
      Next

      ' The title receives the whole group. If no textures exist, the title is still added, with
      ' an empty group.
      viewModel.AddTitle("Type", filterVMs)
      viewModel.AddFilters(filterVMs)

      Return viewModel
    End Function

    Public Shared Function CreatePixelFormatFilter(gameComponent As IGameComponent, allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
      ' All enum values are listed, so the filters follow the enum's declaration order rather than
      ' alphabetical order.
      Dim formats = [Enum].GetValues(Of UPixelFormat)().OfType(Of UPixelFormat).ToArray()

      Dim viewModel As New FilterCollectionViewModel(allTextures)
      Dim filterVMs As New List(Of FilterViewModel)

      ' Formats are visited in enum order. Any other format gets a filter only if some texture
      ' uses it.
      For Each pixelFormat In formats
        ' NotSupported expands into one unchecked, not-supported filter per distinct format name,
        ' sorted. The predicate compares names only.
        If pixelFormat = UPixelFormat.NotSupported Then
          ' Distinct names are sorted alphabetically; for example, names B, A, B produce filters A
          ' then B.
          Dim customFormats = allTextures.
            Where(Function(x) x.PixelFormat = UPixelFormat.NotSupported).
            Select(Function(x) x.PixelFormatName).
            Distinct.
            OrderBy(Function(x) x).
            ToArray()

          For Each customFormat In customFormats
            filterVMs.Add(viewModel.CreateFilter(customFormat,
                                                 Function(x) x.PixelFormatName = customFormat,
                                                 False,
                                                 FilterType.NotSupported))
          Next
        ElseIf allTextures.Any(Function(x) x.PixelFormat = pixelFormat) Then
          ' Supported formats that occur in the set start checked.
          filterVMs.Add(viewModel.CreateFilter(pixelFormat.ToString(),
                                               Function(x) x.PixelFormat = pixelFormat,
                                               True,
                                               FilterType.Default))
        End If
      Next

      viewModel.AddTitle("Pixel format", filterVMs)
      viewModel.AddFilters(filterVMs)

      Return viewModel
    End Function

    Public Shared Function CreateStorageFilter(gameComponent As IGameComponent, allTextures As IEnumerable(Of IFilteredTexture)) As FilterCollectionViewModel
      Dim viewModel As New FilterCollectionViewModel(allTextures)

      Dim packageTextureStorageName As Func(Of IFilteredTexture, Boolean) = Nothing
      Dim dependentTextureStorageName As Func(Of IFilteredTexture, Boolean) = Nothing


      ' For a DLC, storage-backed textures split into two groups by IsMainGame, titled with the
      ' base game's name and the DLC's name. The base-game group starts unchecked and the DLC
      ' group checked, because the check-state arguments are Not IsDLC and IsDLC inside this
      ' branch.
      If gameComponent.IsDLC Then
        packageTextureStorageName = Function(x) Not x.IsMissingStorage AndAlso x.IsMainGame
        dependentTextureStorageName = Function(x) Not x.IsMissingStorage AndAlso Not x.IsMainGame

        AddStorageFilters(viewModel, $"Storage: {gameComponent.Game.DisplayName}", allTextures, packageTextureStorageName, Not gameComponent.IsDLC)
        AddStorageFilters(viewModel, $"Storage: {gameComponent.DisplayName}", allTextures, dependentTextureStorageName, gameComponent.IsDLC)
      Else
        ' Outside a DLC, only storage-backed textures with IsMainGame set are grouped, and they
        ' start checked. Textures that are neither main-game nor missing storage get no storage
        ' filter.
        packageTextureStorageName = Function(x) Not x.IsMissingStorage AndAlso x.IsMainGame

        AddStorageFilters(viewModel, "Storage", allTextures, packageTextureStorageName, Not gameComponent.IsDLC)
      End If

      ' Textures with missing storage form a separate unchecked Errors group, added after the
      ' others.
      Dim missingStorage As Func(Of IFilteredTexture, Boolean) = Function(x) x.IsMissingStorage
      AddStorageFilters(viewModel, "Missing Storage", allTextures, missingStorage, False, FilterType.Errors)

      Return viewModel
    End Function

    ''' <summary>
    ''' Each filter is unsubscribed before disposal so it can no longer raise Updated through this
    ''' collection. The fields are then set to Nothing, so later calls find no lists.
    ''' </summary>
    Protected Overrides Sub OnDispose()
      If _filters IsNot Nothing Then
        _filters.ForEach(Sub(x)
                           RemoveHandler x.PropertyChanged, AddressOf OnFilterPropertyChanged

                           x.Dispose()
                         End Sub)

        _filters = Nothing
      End If

      If _items IsNot Nothing Then
        ' ToList iterates a copy of Items, which holds the title view models as well as the
        ' filters.
        _items.ToList.ForEach(Sub(x) x.Dispose())
        _items = Nothing
      End If

      _textures = Nothing

      MyBase.OnDispose()
    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Builds one titled group with one filter per distinct TFC name among the textures that pass
    ''' filter. Each created predicate re-applies filter, so a name shared with another group
    ''' matches only this group's textures.
    ''' </summary>
    Private Shared Sub AddStorageFilters(vm As FilterCollectionViewModel, title As String,
                                         allTextures As IEnumerable(Of IFilteredTexture),
                                         filter As Func(Of IFilteredTexture, Boolean),
                                         isDefaultChecked As Boolean,
                                         Optional filterType As FilterType = FilterType.Default)
      Dim names = allTextures _
        .Where(filter) _
        .Select(Function(x) x.TFC) _
        .OrderBy(Function(x) x) _
        .Distinct() _
        .ToArray()

      ' An empty group adds neither a title nor filters.
      If Not names.Any Then Exit Sub

      Dim filters As List(Of FilterViewModel)

      filters = New List(Of FilterViewModel)

      ' Known storage names are pulled out first, in this fixed order, and the remaining names
      ' follow in sorted order. For example, sorted names a, local, z, where local equals
      ' LocalStorageName, become filters local, a, z.
      If names.Contains(UConstants.LocalStorageName) Then
        names = names.Except({UConstants.LocalStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.LocalStorageName,
                                    Function(x) x.TFC = UConstants.LocalStorageName AndAlso
                                                filter(x),
                                    isDefaultChecked,
                                    filterType))
      End If

      If names.Contains(UConstants.LocalSeparateDataStorageName) Then
        names = names.Except({UConstants.LocalSeparateDataStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.LocalSeparateDataStorageName,
                                    Function(x) x.TFC = UConstants.LocalSeparateDataStorageName AndAlso
                                                filter(x),
                                    isDefaultChecked,
                                    filterType))
      End If

      If names.Contains(UConstants.LocalCompressedStorageName) Then
        names = names.Except({UConstants.LocalCompressedStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.LocalCompressedStorageName,
                                    Function(x) x.TFC = UConstants.LocalCompressedStorageName AndAlso
                                                filter(x),
                                    isDefaultChecked,
                                    filterType))
      End If

      If names.Contains(UConstants.LocalStorageAsExternalPackageName) Then
        names = names.Except({UConstants.LocalStorageAsExternalPackageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.LocalStorageAsExternalPackageName,
                                    Function(x) x.TFC = UConstants.LocalStorageAsExternalPackageName AndAlso
                                                filter(x),
                                    isDefaultChecked,
                                    filterType))
      End If

      ' The three mipmap-related names ignore the caller's check state and style. The first two
      ' become unchecked NotSupported filters and the last becomes an unchecked Errors filter.
      If names.Contains(UConstants.NoMipmapStorageName) Then
        names = names.Except({UConstants.NoMipmapStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.NoMipmapStorageName,
                                    Function(x) x.TFC = UConstants.NoMipmapStorageName AndAlso
                                                filter(x),
                                    False,
                                    FilterType.NotSupported))
      End If

      If names.Contains(UConstants.EmptyMipmapStorageName) Then
        names = names.Except({UConstants.EmptyMipmapStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.EmptyMipmapStorageName,
                                    Function(x) x.TFC = UConstants.EmptyMipmapStorageName AndAlso
                                                filter(x),
                                    False,
                                    FilterType.NotSupported))
      End If

      If names.Contains(UConstants.MipmapErrorStorageName) Then
        names = names.Except({UConstants.MipmapErrorStorageName}).ToArray()

        filters.Add(vm.CreateFilter(UConstants.MipmapErrorStorageName,
                                    Function(x) x.TFC = UConstants.MipmapErrorStorageName AndAlso
                                                filter(x),
                                    False,
                                    FilterType.Errors))
      End If

      ' Remaining names use the caller's check state and style.
      For Each name In names
        filters.Add(vm.CreateFilter(name,
                                    Function(x) x.TFC = name AndAlso
                                                filter(x),
                                    isDefaultChecked,
                                    filterType))
      Next

      vm.AddTitle(title, filters)
      vm.AddFilters(filters)
    End Sub

    Private Sub AddTitle(name As String, filters As IEnumerable(Of FilterViewModel))
      ' Only the first title added gets isFirst set to True; the count covers the titles already
      ' in Items.
      Dim isFirst = _items.OfType(Of FilterTitleViewModel).Count = 0

      _items.Add(New FilterTitleViewModel(name, filters, isFirst))
    End Sub

    Private Function CreateFilter(name As String, filter As Func(Of IFilteredTexture, Boolean), isDefaultChecked As Boolean, Optional filterType As FilterType = FilterType.Default) As FilterViewModel
      ' Every filter receives the full set stored at construction, not the subset that selected
      ' its group.
      Return New FilterViewModel(name, _textures, filter, isDefaultChecked, filterType)
    End Function

    Private Sub AddFilters(filters As IEnumerable(Of FilterViewModel))
      For Each vm In filters
        AddFilter(vm)
      Next
    End Sub

    Private Sub AddFilter(vm As FilterViewModel)
      ' OnDispose removes this handler. Adding the filter to _filters makes IsFiltered and
      ' UpdateFilteredCount include it.
      AddHandler vm.PropertyChanged, AddressOf OnFilterPropertyChanged

      _filters.Add(vm)
      _items.Add(vm)
    End Sub

    Private Sub OnFilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
      ' The sender and the original event arguments are dropped; listeners receive this collection
      ' as the sender.
      If e.PropertyName = "IsChecked" Then
        RaiseEvent Updated(Me, EventArgs.Empty)
      End If
    End Sub

#End Region

#End Region

  End Class
End Namespace
