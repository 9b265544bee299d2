Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports UPK.Utils.FBX.Objects
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Meshes

Namespace Packages.Objects
    ''' <summary>
    ''' Detail of one package object (the Objects tab of the package editor). It builds the tabs that
    ''' fit the object's adapter type, tracks whether the object was edited, and turns the edits into
    ''' a patch entry or a save result. It is also the mesh manager of its mesh tabs.
    ''' </summary>
    Public Class MainViewModel
        Inherits ViewModelBase
        Implements Meshes.IMeshManager

#Region "Fields"
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _objectAdapter As IObjectAdapter
        Private ReadOnly _objectExport As IObjectExportAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _isSinglePackage As Boolean

        Private _tabItems As New List(Of LazyTabItemViewModel)
        Private _selectedTabItem As LazyTabItemViewModel
        ''' <summary>
        ''' Shared by all instances, so the tab chosen for one object is selected again for the next.
        ''' </summary>
        Private Shared _selectedTabIndex As Integer = 0

        ' Tab contents that hold edits; they are created by the tab factories.
        Private _properties As Properties.MainViewModel
        Private ReadOnly _editors As New List(Of EditableObjectDataViewModelBase)
        Private _lods As Meshes.LODsViewModel

        ''' <summary>
        ''' Property size change of property panels replaced by a reload, still to be saved.
        ''' </summary>
        Private _propertySizeDiff As Integer
        Private _isObjectUpdated As Boolean
        Private _isNameUpdated As Boolean
        Private _isDirty As Boolean
        Private _markedAsDeleted As Boolean
        Private _errorMessage As String
#End Region

#Region "Constructors"
        Public Sub New(package As IPackageAdapter,
                       objectAdapter As IObjectAdapter,
                       dialogService As IPackageDialogService,
                       gameComponent As IGameComponent,
                       externalStorageResolver As IExternalStorageResolver,
                       isSinglePackage As Boolean)
            Me.New(objectAdapter.ExportObject, dialogService, Nothing, isSinglePackage)
            _package = package
            _objectAdapter = objectAdapter
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver

            BuildTabs()
        End Sub

        ''' <summary>
        ''' The detail shown when the object could not be loaded: it has no tabs and cannot be edited.
        ''' </summary>
        Public Sub New(objectExport As IObjectExportAdapter, dialogService As IPackageDialogService, errorMessage As String, isSinglePackage As Boolean)
            _objectExport = objectExport
            _dialogService = dialogService
            _errorMessage = errorMessage
            _isSinglePackage = isSinglePackage

            _RenameCommand = New AsyncRelayCommand(AddressOf RenameCommandExecuteAsync, AddressOf CanEdit)
            _DeleteCommand = New RelayCommand(AddressOf DeleteCommandExecute, AddressOf DeleteCommandCanExecute)
            _RestoreCommand = New RelayCommand(AddressOf RestoreCommandExecute, Function() MarkedAsDeleted)
            _ExportBinaryDataCommand = New AsyncRelayCommand(AddressOf ExportBinaryDataCommandExecuteAsync, AddressOf CanEdit)
            _ImportBinaryDataCommand = New AsyncRelayCommand(AddressOf ImportBinaryDataCommandExecuteAsync, AddressOf CanEdit)
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property RenameCommand As ICommand
        Public ReadOnly Property DeleteCommand As ICommand
        Public ReadOnly Property RestoreCommand As ICommand
        Public ReadOnly Property ExportBinaryDataCommand As ICommand
        Public ReadOnly Property ImportBinaryDataCommand As ICommand

        Public ReadOnly Property ObjectExport As IObjectExportAdapter
            Get
                Return _objectExport
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _objectExport.ObjectName.ToString()
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return _objectExport.ClassName
            End Get
        End Property

        Public ReadOnly Property GroupPath As String
            Get
                Return _objectExport.GroupPath
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(_errorMessage)
            End Get
        End Property

        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Private Set(value As Boolean)
                If value <> _isDirty Then
                    _isDirty = value
                    OnPropertyChanged(NameOf(IsDirty))
                End If
            End Set
        End Property

        Public Property MarkedAsDeleted As Boolean
            Get
                Return _markedAsDeleted
            End Get
            Private Set(value As Boolean)
                If value <> _markedAsDeleted Then
                    _markedAsDeleted = value
                    OnPropertyChanged(NameOf(MarkedAsDeleted))
                    UpdateIsDirty()
                End If
            End Set
        End Property

        Public ReadOnly Property TabItems As IEnumerable(Of LazyTabItemViewModel)
            Get
                Return _tabItems
            End Get
        End Property

        Public Property SelectedTabItem As LazyTabItemViewModel
            Get
                Return _selectedTabItem
            End Get
            Set(value As LazyTabItemViewModel)
                If Not ReferenceEquals(value, _selectedTabItem) Then
                    _selectedTabItem = value
                    ' A cleared selection (tabs rebuilt or disposed) keeps the remembered index.
                    If value IsNot Nothing Then _selectedTabIndex = _tabItems.IndexOf(value)
                    OnPropertyChanged(NameOf(SelectedTabItem))
                End If
            End Set
        End Property

        Private Shared ReadOnly Property Busyness As Services.IBusynessService
            Get
                Return Services.ServiceLocator.Instance.GetService(Of Services.IBusynessService)()
            End Get
        End Property
#End Region

#Region "Patch and save"
        ''' <summary>
        ''' Pending edits of the tabs are written to the adapter first, so the entry holds them.
        ''' </summary>
        Public Function GetPackagePatchEntry() As ObjectUpdate
            ApplyEdits()
            Return _objectAdapter.GetPackagePatchEntry()
        End Function

        ''' <summary>
        ''' Replaces the object's data with the patch's; the tabs are rebuilt from the new data.
        ''' </summary>
        Public Sub LoadGamePatch(update As ObjectUpdate, refRemapper As IReferenceRemapper)
            Dim errors = _objectAdapter.LoadObjectUpdate(update, _package.Names.NameProvider, refRemapper).
                Where(Function(x) x.Key = "Error").Select(Function(x) x.Value).ToArray()
            If errors.Any() Then Throw New InvalidOperationException($"{Name}: {String.Join(Environment.NewLine, errors)}")

            _isObjectUpdated = True
            ResetTabs()
            UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' The property size change is counted from the property panels; the rest of the growth is
        ''' the difference between the export's size and the adapter's calculated size.
        ''' </summary>
        Public Function Save() As ObjectUpdateResult
            Dim propertySizeIncrement = _propertySizeDiff + If(_properties Is Nothing, 0, _properties.SizeDiff)
            ApplyEdits()

            Dim originalSize = CInt(_objectExport.SerializedData.Size)
            If MarkedAsDeleted Then
                ' A deleted object is emptied: its original bytes are zeroed.
                Return New ObjectUpdateResult(_objectAdapter, False, True, True, 0, originalSize, 0)
            End If

            If _isObjectUpdated Then
                ' The updater writes the whole object, so the data no tab has read is loaded first.
                _objectAdapter.LoadAllData()
                _objectAdapter.MarkedAsUpdated = True
            End If
            Return New ObjectUpdateResult(_objectAdapter, _isNameUpdated, _isObjectUpdated, False, propertySizeIncrement, originalSize, CInt(_objectAdapter.GetCalculatedLocalDataSize(_package.Profile)))
        End Function
#End Region

#Region "IMeshManager"
        Public Event MeshSectionMaterialUpdated As EventHandler Implements Meshes.IMeshManager.MeshSectionMaterialUpdated
        Public Event MeshMaterialUpdating As EventHandler(Of Meshes.MaterialUpdatedEventArgs) Implements Meshes.IMeshManager.MeshMaterialUpdating
        Public Event MeshMaterialUpdated As EventHandler Implements Meshes.IMeshManager.MeshMaterialUpdated

        ''' <summary>
        ''' Replaces a material of the mesh in every section that uses it.
        ''' </summary>
        Public Sub EditMeshMaterial(oldRef As Integer, newRef As Integer) Implements Meshes.IMeshManager.EditMeshMaterial
            ' Section view models update their section and reload their textures.
            RaiseEvent MeshMaterialUpdating(Me, New Meshes.MaterialUpdatedEventArgs(oldRef, newRef))

            ' Sections with no view model (LOD never shown) are updated here.
            For Each lod In DirectCast(_objectAdapter, IMeshAdapter).GetLODs()
                For Each section In lod.GetMeshSections()
                    If section.MaterialReference IsNot Nothing AndAlso section.MaterialReference.Value.Index = oldRef Then section.UpdateMaterial(newRef)
                Next
            Next

            SetIsDirty()
            RaiseEvent MeshMaterialUpdated(Me, EventArgs.Empty)
        End Sub

        Public Async Function EditMeshSectionMaterial(section As IMeshSectionAdapter) As Task(Of Boolean) Implements Meshes.IMeshManager.EditMeshSectionMaterial
            Dim oldRef = If(section.MaterialReference Is Nothing, 0, section.MaterialReference.Value.Index)
            Dim dialog = _dialogService.CreateSelectObjectReferenceViewModel(oldRef, UConstants.Material)
            Await _dialogService.ShowDialogAsync(dialog)
            If dialog.IsCancelled Then Return False

            section.UpdateMaterial(dialog.Value)
            SetIsDirty()
            RaiseEvent MeshSectionMaterialUpdated(Me, EventArgs.Empty)
            Return True
        End Function

        Public Function CanEditMeshSectionMaterial() As Boolean Implements Meshes.IMeshManager.CanEditMeshSectionMaterial
            Return CanEdit()
        End Function

        Public Function CanImportFBX() As Boolean Implements Meshes.IMeshManager.CanImportFBX
            Return CanEdit()
        End Function

        Public Sub SetIsDirty() Implements Meshes.IMeshManager.SetIsDirty
            _isObjectUpdated = True
            UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' Reads a mesh from an FBX file and loads it into the LOD. Skeletal meshes first get their
        ''' vertex weights checked and, when the FBX skeleton differs, a choice of how to handle it.
        ''' </summary>
        Public Async Function ImportFBXAsync(mesh As IMeshAdapter, lod As IMeshLODAdapter) As Task Implements Meshes.IMeshManager.ImportFBXAsync
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog() With {
                .Title = "Import FBX",
                .DefaultExt = ".fbx",
                .Filter = "FBX file (*.fbx)|*.fbx"
            }
            If Not String.IsNullOrEmpty(My.Settings.FBXFolder) AndAlso Directory.Exists(My.Settings.FBXFolder) Then openFileDialog.InitialDirectory = My.Settings.FBXFolder
            If openFileDialog.ShowDialog() <> True Then Return

            Dim fi As New FileInfo(openFileDialog.FileName)
            My.Settings.FBXFolder = fi.DirectoryName
            My.Settings.Save()

            Dim errorMessage As String = Nothing
            Try
                If Not Await ImportGeometryAsync(fi, mesh, lod, _package, _dialogService) Then Return

                SetIsDirty()
                ' The import may change sections, materials and the shadow flags of LODInfo.
                mesh.ResetUniqueMaterialReferences()
                ReloadProperties()
                RaiseEvent MeshSectionMaterialUpdated(Me, EventArgs.Empty)
                If _lods IsNot Nothing Then Await _lods.ReloadAsync()
            Catch ex As Exception
                errorMessage = ex.Message
            Finally
                Busyness.SetIdleness()
            End Try

            If errorMessage IsNot Nothing Then Await ShowMessageAsync("FBX import", errorMessage)
        End Function

        ''' <summary>
        ''' ImportFBXAsync's import of the picked file: reads it, asks the dialogs the mesh needs and
        ''' loads the geometry into the LOD. False when the user cancels a dialog.
        ''' </summary>
        Friend Shared Async Function ImportGeometryAsync(fi As FileInfo, mesh As IMeshAdapter, lod As IMeshLODAdapter, package As IPackageAdapter, dialogService As IPackageDialogService) As Task(Of Boolean)
            Dim fbx As New FBXFile()
            Busyness.SetBusyness("Reading FBX...")
            Dim geometries = Await Task.Run(Function() fbx.Read(fi).ToArray())
            Busyness.SetIdleness()
            If Not geometries.Any() Then Throw New InvalidDataException($"{fi.Name} holds no mesh.")

            Dim geometry As IGeometryNode = geometries.First()
            If geometries.Count() > 1 Then
                Dim selectMesh As New Dialogs.SelectMeshViewModel(geometries)
                Await dialogService.ShowDialogAsync(selectMesh)
                If selectMesh.IsCancelled Then Return False
                geometry = selectMesh.SelectedMesh
            End If

            Dim meshBones = If(mesh.GetIndexedBones(), Array.Empty(Of IBone)())
            ' Parentless FBX bones are renamed to the skeleton's root bone.
            Dim rootBoneName = meshBones.FirstOrDefault(Function(x) x.Parent Is Nothing)?.Name
            Dim importResult = Await Task.Run(Function() fbx.GetGeometryData(geometry, rootBoneName))
            Dim data = importResult.Data
            Dim updateBonePositions = False

            If TypeOf mesh Is ISkeletalMeshAdapter Then
                ' Four weights per vertex, six when the LOD stores the extra weight array; the
                ' extra influences some games have are not written by the importer.
                Dim lodProfile = package.Profile.Mesh.FStaticLODModel
                Dim maxWeightCount = If(lodProfile.HasExtraBoneWeightArray, 6, 4)
                Dim stats = importResult.GetWeightValidation(maxWeightCount)
                Dim weightValidation As Dialogs.VertexWeightValidationViewModel = Nothing
                If Not stats.IsValid Then
                    weightValidation = New Dialogs.VertexWeightValidationViewModel(stats, maxWeightCount, lodProfile.HasExtraVertexInfluences)
                    Await dialogService.ShowDialogAsync(weightValidation)
                    If weightValidation.IsCancelled Then Return False
                End If
                data.VertexBoneWeights = GetImportWeights(data, weightValidation, maxWeightCount, rootBoneName)

                Dim mismatches = data.GetBonePositionMismatch(meshBones).ToArray()
                If mismatches.Any() Then
                    Dim skeletonImport As New Dialogs.SelectSkeletonImportViewModel(mismatches.Length, meshBones.Count())
                    Await dialogService.ShowDialogAsync(skeletonImport)
                    If skeletonImport.IsCancelled Then Return False
                    If skeletonImport.IsUpdateSkeleton Then
                        updateBonePositions = True
                    ElseIf skeletonImport.IsMorphGeometry Then
                        data.MorphVertices(meshBones)
                    End If
                End If
            End If

            data.Validate(fi.Name, lod.MaxTriangleIndex)
            Dim boneMap As New BoneMap(If(data.VertexBoneWeights, New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))), meshBones)

            Busyness.SetBusyness("Importing FBX...")
            Await Task.Run(Sub() mesh.LoadGeometryData(lod.LODIndex, data, boneMap, updateBonePositions))
            Busyness.SetIdleness()
            Return True
        End Function
#End Region

#Region "Commands"
        Private Function CanEdit() As Boolean
            Return _objectAdapter IsNot Nothing AndAlso Not MarkedAsDeleted AndAlso Not Busyness.IsBusy
        End Function

        Private Async Function RenameCommandExecuteAsync() As Task
            Dim nameIndex = _objectExport.ObjectName.NameIndex
            Dim dialog = _dialogService.CreateSelectNameViewModel(nameIndex.NameIndex, nameIndex.Suffix)
            Await _dialogService.ShowDialogAsync(dialog)
            If dialog.IsCancelled OrElse dialog.SelectedItem Is Nothing Then Return

            ' The exports table renames the entry; the save then also writes the name.
            _dialogService.ObjectExportManager.RenameExport(_objectExport, New UNameIndex() With {.NameIndex = dialog.SelectedItem.Index, .Suffix = dialog.Suffix})
            _isNameUpdated = True
            OnPropertyChanged(NameOf(Name))
            OnPropertyChanged(NameOf(GroupPath))
            UpdateIsDirty()
        End Function

        ''' <summary>
        ''' Only a saved copy can remove an object; a patch has no way to express it.
        ''' </summary>
        Private Function DeleteCommandCanExecute() As Boolean
            Return _isSinglePackage AndAlso CanEdit()
        End Function

        Private Sub DeleteCommandExecute()
            _dialogService.ObjectExportManager.DeleteExport(_objectExport)
            MarkedAsDeleted = True
        End Sub

        Private Sub RestoreCommandExecute()
            _dialogService.ObjectExportManager.RestoreExport(_objectExport)
            MarkedAsDeleted = False
        End Sub

        ''' <summary>
        ''' Writes the object's current data to the workspace's ObjectBinaryData folder.
        ''' </summary>
        Private Async Function ExportBinaryDataCommandExecuteAsync() As Task
            Dim message As String
            Try
                Dim filePath = Path.Combine(Workspace.GetExportBinaryDataFolderPath(_gameComponent), _objectAdapter.ObjectId.GetFileName(UConstants.BinaryExportExtension))
                Busyness.SetBusyness("Exporting binary data...")
                Await Task.Run(Sub() _objectAdapter.GetBinaryDataExport(filePath).Write())
                message = $"{Name} exported to {filePath}"
            Catch ex As Exception
                message = ex.Message
            Finally
                Busyness.SetIdleness()
            End Try

            Await ShowMessageAsync("Export binary data", message)
        End Function

        ''' <summary>
        ''' Replaces the object's data with an exported object's (same class), in the three steps of
        ''' ObjectImporter. A cancelled or failed import reads the object back from the package.
        ''' </summary>
        Private Async Function ImportBinaryDataCommandExecuteAsync() As Task
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog() With {
                .Title = "Import binary data",
                .DefaultExt = UConstants.BinaryExportExtension,
                .Filter = $"Object binary data (*{UConstants.BinaryExportExtension})|*{UConstants.BinaryExportExtension}",
                .InitialDirectory = Workspace.GetExportBinaryDataFolderPath(_gameComponent)
            }
            If openFileDialog.ShowDialog() <> True Then Return

            Dim errorMessage As String = Nothing
            Dim isDataLoaded = False
            Dim isImported = False
            Try
                Dim file As New ObjectBinaryDataExport(openFileDialog.FileName)
                file.Read()
                If file.ObjectClassName <> Type Then
                    errorMessage = $"{Path.GetFileName(openFileDialog.FileName)} holds a {file.ObjectClassName}, not a {Type}."
                    Exit Try
                End If

                Dim sourceObjectName = Path.GetFileNameWithoutExtension(openFileDialog.FileName)
                ' The group path ends with the object's name, e.g. "Group\Name" gives "Group\".
                Dim targetPath = GroupPath.Substring(0, GroupPath.Length - Name.Length)
                Dim importer As New ObjectImporter()

                isDataLoaded = True
                Dim loadResult = Await importer.LoadBinaryDataExport(_objectAdapter, file, sourceObjectName, targetPath, Name, False, _dialogService)
                If loadResult Is Nothing Then Exit Try

                Dim remappings = Await importer.GetImportRemappings(_objectAdapter, file, sourceObjectName, targetPath, loadResult.TargetObjectName, False, _dialogService)
                If remappings Is Nothing Then Exit Try

                isImported = Await importer.FinalizeImport(_objectAdapter, file, loadResult, remappings, sourceObjectName, _dialogService)
            Catch ex As Exception
                errorMessage = ex.Message
            End Try

            If isImported Then
                _isObjectUpdated = True
            ElseIf isDataLoaded Then
                ' Drops the partly imported data and reads the object again.
                _objectAdapter.ClearData()
                _objectAdapter.LoadAllData()
            End If

            If isDataLoaded Then
                ResetTabs()
                UpdateIsDirty()
            End If

            If errorMessage IsNot Nothing Then Await ShowMessageAsync("Import binary data", errorMessage)
        End Function

        Private Function ShowMessageAsync(title As String, message As String) As Task
            Return _dialogService.ShowDialogAsync(New Dialogs.MessageBoxViewModel(title, message))
        End Function
#End Region

#Region "Tabs"
        ''' <summary>
        ''' Every object gets its properties; meshes, materials, material instances and textures get
        ''' their own tabs. Development mode adds the raw listings.
        ''' </summary>
        Private Sub BuildTabs()
            _tabItems = New List(Of LazyTabItemViewModel)
            Dim isDevelopmentMode = Workspace.Mode = Mode.Development

            _tabItems.Add(New LazyTabItemViewModel($"Properties ({_objectAdapter.ObjectProperties.Count()})", AddressOf CreatePropertiesViewModel))

            Dim mesh = TryCast(_objectAdapter, IMeshAdapter)
            If mesh IsNot Nothing Then
                _tabItems.Add(New LazyTabItemViewModel("LODs", Function()
                                                                   _lods = New Meshes.LODsViewModel(mesh, _externalStorageResolver, _gameComponent, Me)
                                                                   Return _lods
                                                               End Function))
                _tabItems.Add(New LazyTabItemViewModel("Materials", Function() AddEditor(New Meshes.MaterialsViewModel(mesh, _package, _dialogService, Me))))
                _tabItems.Add(New LazyTabItemViewModel("UV Maps", Function() New Meshes.UVsViewModel(mesh, Me)))
                If TypeOf mesh Is IStaticMeshAdapter Then
                    _tabItems.Add(New LazyTabItemViewModel("StaticMesh data", Function() AddEditor(New Meshes.StaticMeshDataViewModel(DirectCast(mesh, IStaticMeshAdapter)))))
                ElseIf TypeOf mesh Is ISkeletalMeshAdapter Then
                    _tabItems.Add(New LazyTabItemViewModel("SkeletalMesh data", Function() AddEditor(New Meshes.SkeletalMeshDataViewModel(DirectCast(mesh, ISkeletalMeshAdapter)))))
                End If
            End If

            Dim material = TryCast(_objectAdapter, IMaterialBaseAdapter)
            If material IsNot Nothing Then
                _tabItems.Add(New LazyTabItemViewModel("Textures", Function() AddEditor(New Materials.TexturesViewModel(material, _package, _dialogService))))
                If TypeOf material Is IMaterialAdapter Then
                    _tabItems.Add(New LazyTabItemViewModel("Object references", Function() New Global.UPK.Explorer.Materials.ObjectReferencesViewModel(DirectCast(material, IMaterialAdapter))))
                    If isDevelopmentMode Then
                        _tabItems.Add(New LazyTabItemViewModel("Texture references", Function() New Global.UPK.Explorer.Materials.TexturesViewModel(DirectCast(material, IMaterialAdapter)), Brushes.OliveDrab))
                    End If
                ElseIf TypeOf material Is IMaterialInstanceConstantAdapter Then
                    _tabItems.Add(New LazyTabItemViewModel("Names", Function() New Global.UPK.Explorer.MaterialInstanceConstants.NamesViewModel(DirectCast(material, IMaterialInstanceConstantAdapter))))
                    If isDevelopmentMode Then
                        _tabItems.Add(New LazyTabItemViewModel("Texture references", Function() New Global.UPK.Explorer.MaterialInstanceConstants.TexturesViewModel(DirectCast(material, IMaterialInstanceConstantAdapter)), Brushes.OliveDrab))
                    End If
                End If
            End If

            Dim texture = TryCast(_objectAdapter, ITexture2DAdapter)
            If texture IsNot Nothing Then
                _tabItems.Add(New LazyTabItemViewModel($"Mipmaps: {texture.MipmapCount}", Function()
                                                                                              Dim mipmaps As New Global.UPK.Explorer.Textures.MipmapsViewModel(texture, _externalStorageResolver, isDevelopmentMode)
                                                                                              mipmaps.Initialize()
                                                                                              Return mipmaps
                                                                                          End Function))
            End If

            If isDevelopmentMode AndAlso _objectAdapter.ExtraDataSize > 0 Then
                _tabItems.Add(New LazyTabItemViewModel($"Extra data ({_objectAdapter.ExtraDataSize})", Function() New ExtraDataViewModel(_objectAdapter), Brushes.OliveDrab))
            End If

            ' The remembered index may not exist for this object; the first tab is used then.
            _selectedTabItem = If(_selectedTabIndex >= 0 AndAlso _selectedTabIndex < _tabItems.Count, _tabItems(_selectedTabIndex), _tabItems.FirstOrDefault())
        End Sub

        ''' <summary>
        ''' Rebuilds the tabs after the object's data was replaced; pending tab edits are dropped.
        ''' </summary>
        Private Sub ResetTabs()
            Dim selectedIndex = _selectedTabIndex
            DisposeTabs()
            _propertySizeDiff = 0
            _selectedTabIndex = selectedIndex
            BuildTabs()
            OnPropertyChanged(NameOf(TabItems))
            OnPropertyChanged(NameOf(SelectedTabItem))
        End Sub

        Private Sub DisposeTabs()
            If _properties IsNot Nothing Then
                RemoveHandler _properties.PropertyChanged, AddressOf OnTabContentPropertyChanged
                _properties = Nothing
            End If
            _editors.ForEach(Sub(x) RemoveHandler x.PropertyChanged, AddressOf OnTabContentPropertyChanged)
            _editors.Clear()
            _lods = Nothing
            _selectedTabItem = Nothing

            ' The tabs dispose the contents they created.
            If _tabItems IsNot Nothing Then
                _tabItems.ForEach(Sub(x) x.Dispose())
                _tabItems = Nothing
            End If
        End Sub

        Private Function CreatePropertiesViewModel() As Properties.MainViewModel
            _properties = New Properties.MainViewModel(_objectAdapter, _dialogService)
            AddHandler _properties.PropertyChanged, AddressOf OnTabContentPropertyChanged
            Return _properties
        End Function

        Private Function AddEditor(Of T As EditableObjectDataViewModelBase)(editor As T) As T
            AddHandler editor.PropertyChanged, AddressOf OnTabContentPropertyChanged
            _editors.Add(editor)
            Return editor
        End Function

        ''' <summary>
        ''' Writes the tabs' pending edits to the adapter.
        ''' </summary>
        Private Sub ApplyEdits()
            ' Set first, so IsDirty stays True while the tabs turn clean.
            If (_properties IsNot Nothing AndAlso _properties.IsDirty) OrElse _editors.Any(Function(x) x.IsDirty) Then _isObjectUpdated = True

            If _properties IsNot Nothing Then _properties.Save()
            _editors.ToList().ForEach(Sub(x) x.Save())
        End Sub

        ''' <summary>
        ''' Re-reads the property panel from the adapter once its pending edits are written.
        ''' </summary>
        Private Sub ReloadProperties()
            If _properties Is Nothing Then Return
            ApplyEdits()
            _propertySizeDiff += _properties.SizeDiff
            _properties.Reload()
        End Sub

        Private Sub UpdateIsDirty()
            IsDirty = _isObjectUpdated OrElse _isNameUpdated OrElse MarkedAsDeleted _
                OrElse (_properties IsNot Nothing AndAlso _properties.IsDirty) _
                OrElse _editors.Any(Function(x) x.IsDirty)
        End Sub

        Private Sub OnTabContentPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(IsDirty) Then UpdateIsDirty()
        End Sub

        ''' <summary>
        ''' Imports the skeletal weights of every vertex, handled as chosen in the validation dialog
        ''' (Nothing when the weights were valid, then only the byte rounding is fixed).
        ''' </summary>
        Private Shared Function GetImportWeights(data As IExtendedGeometryData, validation As Dialogs.VertexWeightValidationViewModel, maxWeightCount As Integer, rootBoneName As String) As IReadOnlyDictionary(Of Integer, IEnumerable(Of IWeighedVertex))
            Dim result As New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))
            For vertexIndex = 0 To data.Vertices.Count() - 1
                Dim weights As IEnumerable(Of IWeighedVertex) = Nothing
                If data.VertexBoneWeights Is Nothing OrElse Not data.VertexBoneWeights.TryGetValue(vertexIndex, weights) Then weights = Array.Empty(Of IWeighedVertex)()

                If validation Is Nothing Then
                    If weights.Any() Then weights = VertexWeightNormalizer.PreNormalizeFBXWeights(weights, 1.0)
                ElseIf validation.IsNormalize Then
                    If weights.Any() Then weights = VertexWeightNormalizer.NormalizeWeights(weights, maxWeightCount)
                ElseIf validation.IsAssignToRoot Then
                    ' A vertex already at a full share only gets the byte rounding fixed; the root bone takes the others' remainder.
                    weights = VertexWeightNormalizer.DropExtraWeights(If(weights.Sum(Function(x) x.BoneWeightDouble) >= 1.0, VertexWeightNormalizer.PreNormalizeFBXWeights(weights, 1.0), VertexWeightNormalizer.AssignRemainderToRootNode(weights, vertexIndex, rootBoneName)), maxWeightCount)
                Else
                    weights = VertexWeightNormalizer.DropExtraWeights(weights, maxWeightCount)
                End If

                If weights.Any() Then result.Add(vertexIndex, weights.ToArray())
            Next
            Return result
        End Function
#End Region

        Protected Overrides Sub OnDispose()
            DisposeTabs()
            MyBase.OnDispose()
        End Sub
    End Class
End Namespace
