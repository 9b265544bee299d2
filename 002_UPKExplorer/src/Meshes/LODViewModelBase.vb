' Builds the shared view-model state for displaying one level of detail of a mesh in a WPF 3D
' viewport and for exporting it to FBX. The constructor reads the level's geometry once. It
' normalises the model into a unit-sized box, builds bone and bone-link boxes, gathers statistics,
' and places the camera through UpdateAxes. A derived class then calls InitializeSections to
' create one section view model per mesh section through CreateMeshSectionViewModel, and
' InitializeAsync later loads their vertices and textures. Display toggles are Shared fields, so
' every instance of the same constructed generic type sees one set of flags, while camera,
' transform and section state stay per instance.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Meshes.Renders
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Meshes
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports UPK.Utils.GameProfiles

Namespace Meshes
    ''' <summary>
    ''' Generic over the section view-model type so derived classes choose the concrete section type
    ''' that CreateMeshSectionViewModel returns and that the list _meshSections holds.
    ''' </summary>
    Public MustInherit Class LODViewModelBase(Of TSectionViewModel As MeshSectionViewModelBase)
        Inherits ViewModelBase
        Implements ILODViewModel
        ''' <summary>
        ''' Shared orientation flag. Because the class is generic, each constructed type
        ''' LODViewModelBase(Of X) has its own copy of this and every other Shared field.
        ''' </summary>
        Private Shared _isYUp As Boolean
        ''' <summary>
        ''' The orientation this instance last applied in UpdateAxes. It is Nothing until the first
        ''' call, which forces that first call to position the camera.
        ''' </summary>
        Private _currentIsYUpValue As Boolean?
        ''' <summary>
        ''' Axis geometry is built lazily on first read and then reused by all instances of the
        ''' constructed type.
        ''' </summary>
        Private Shared _xAxisPositions As Point3DCollection
        Private Shared _yAxisPositions As Point3DCollection
        Private Shared _zAxisPositions As Point3DCollection
        Private Shared _axisTriangleIndices As Int32Collection
        ''' <summary>
        ''' Bone cubes and parent links, in the same normalised space as the mesh. They stay Nothing
        ''' when the level has no bones or geometry loading failed.
        ''' </summary>
        Private _bonePositions As Point3DCollection
        Private _boneTriangleIndices As Int32Collection
        Private _boneLinkPositions As Point3DCollection
        Private _boneLinkTriangleIndices As Int32Collection

        Private ReadOnly _gameComponent As IGameComponent
        Protected ReadOnly _value As IMeshLODAdapter
        Protected ReadOnly _mesh As IMeshAdapter
        ''' <summary>
        ''' Selected UV channel. It is read and written through the LODUVIndexViewModel closures and
        ''' copied into each section.
        ''' </summary>
        Private _uvIndex As Integer = 0
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _meshSections As List(Of TSectionViewModel) = New List(Of TSectionViewModel)()
        ''' <summary>
        ''' Factor that maps raw vertex coordinates into a box whose largest side is 1. It is passed
        ''' to every section and to CreatePos so all geometry shares one space.
        ''' </summary>
        Private ReadOnly _scale As Single
        Private ReadOnly _hasBones As Boolean
        Private _isInitialized As Boolean
        Private _farPlaneDistance As Double
        Private _transformGroup As Transform3DGroup
        Private _upDirection As Vector3D
        Private _lightDirection As Vector3D
        Private _cameraPosition As Point3D
        Private _lookDirection As Vector3D
        Private _range As Double
        Private _errorMessage As String
        Private _isLoaded As Boolean
        ''' <summary>
        ''' Tri-state summary of section visibility: True if all sections are visible, False if none
        ''' are, and Nothing if they are mixed.
        ''' </summary>
        Private _areAllSectionsVisible As Boolean? = True
        ''' <summary>
        ''' Set while AreAllSectionsVisible pushes a value into every section, so
        ''' OnMeshSectionPropertyChanged does not recompute the summary once per section.
        ''' </summary>
        Private _isSectionVisibilityUpdating As Boolean
        ''' <summary>
        ''' Only mesh, value and externalStorageResolver are checked for Nothing. Any exception
        ''' while reading geometry is caught and becomes ErrorMessage, and the fields not yet set
        ''' keep their defaults, for example _scale and _range at 0. In that case UpdateAxes places
        ''' the camera at the origin.
        ''' </summary>
        Public Sub New(ByVal mesh As IMeshAdapter, ByVal value As IMeshLODAdapter, ByVal externalStorageResolver As IExternalStorageResolver, ByVal gameComponent As IGameComponent)
            If mesh Is Nothing Then
                Throw New ArgumentNullException(NameOf(mesh))
            End If

            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            If externalStorageResolver Is Nothing Then
                Throw New ArgumentNullException(NameOf(externalStorageResolver))
            End If

            Me._externalStorageResolver = externalStorageResolver
            Me._gameComponent = gameComponent
            Me._value = value
            Me._mesh = mesh
            Me._VertexType = VertexType.Undefined
            ' The display name comes from the mesh id, not from the level index.
            Me._Name = mesh.Id.ToString()

            Try
                Dim geometryData As IGeometryData = value.GetGeometryData()
                Dim vertices As IEnumerable(Of FVector) = geometryData.Vertices
                ' With no vertices, every geometry-derived field keeps its default. Bounds,
                ' counts, UV sets and bones are skipped, and only the command and axes are set up
                ' below.
                If vertices IsNot Nothing AndAlso vertices.Any() Then

                    Dim boundX As Boundaries = GetBoundaries(vertices, Function(x) x.X)
                    ' Y is negated here so that the bounds and the centre match the flipped Y used
                    ' when bone positions are built with CreatePos.
                    Dim boundY As Boundaries = GetBoundaries(vertices, Function(x) -1 * x.Y)
                    Dim boundZ As Boundaries = GetBoundaries(vertices, Function(x) x.Z)
                    ' Example: X from -50 to 150 (size 200), Y from 0 to 100 and Z from 0 to 50
                    ' give maxSize 200, so _scale is 0.005. After rescaling, the largest extent is
                    ' 1.
                    Dim maxSize As Single = GetMaxSize(boundX, boundY, boundZ)
                    Me._scale = 1 / maxSize
                    boundX.Rescale(Me._scale)
                    boundY.Rescale(Me._scale)
                    boundZ.Rescale(Me._scale)

                    ' After rescaling, the largest extent is 1 by construction, so the camera
                    ' distance _range is always 3 for any non-empty mesh.
                    maxSize = 1
                    Me._Center = New Point3D(boundX.Center, boundY.Center, boundZ.Center)
                    Me._range = maxSize * 3

                    Me._VertexCount = vertices.Count()
                    ' Every three indices form one triangle, so 36 indices give a FaceCount of 12.
                    ' Integer division drops a trailing partial triangle.
                    Me._FaceCount = geometryData.TriangleIndices.Count() \ 3
                    Me._VertexType = value.VertexType
                    Me._UVType = value.UVType
                    Me._NormalType = value.NormalType

                    Dim uvSetList As New List(Of LODUVIndexViewModel)
                    ' One selector per UV channel. Each selector reads the shared _uvIndex through
                    ' its getter closure. Its setter stores the new index, pushes it into every
                    ' section, and refreshes all selectors so that only the chosen one reports as
                    ' selected.
                    For i = 0 To value.UVSetCount - 1
                        Dim uvSet As New LODUVIndexViewModel(i, Function() _uvIndex, Sub(index)
                                                                                         _uvIndex = index

                                                                                         If _meshSections IsNot Nothing Then
                                                                                             _meshSections.ToList().ForEach(Sub(x) x.UVIndex = index)
                                                                                         End If

                                                                                         UVSets.ToList().ForEach(Sub(x) x.Refresh())
                                                                                     End Sub)
                        uvSetList.Add(uvSet)
                    Next

                    Me._UVSets = uvSetList

                    Me._HasBinormals = value.HasBinormals
                    Me._UVSetCount = value.UVSetCount
                    Me._VertexColorSetCount = value.VertexColorSetCount
                    Me._HasEdges = value.HasEdges
                    Me._EdgeCount = value.EdgeCount
                    ' Bone geometry is built only when the geometry data lists bones. HasBones
                    ' reflects this same check.
                    Me._hasBones = geometryData.Bones.Any()
                    If Me._hasBones Then
                        Dim bonePositionList As New List(Of Point3D)
                        Dim boneTriangleIndexList As New List(Of Integer)

                        Dim boneLinkPositionList As New List(Of Point3D)
                        Dim boneLinkTriangleIndexList As New List(Of Integer)

                        For Each bone In geometryData.Bones
                            ' Each bone appends its own cube points, so its cube indices are
                            ' shifted by the number of points already in the list. For example,
                            ' the second bone's indices start where the first bone's points end.
                            Dim vertexOffset As Integer = bonePositionList.Count
                            boneTriangleIndexList.AddRange(GeometryHelper.CreateCubeTriangleIndices.Select(Function(x) x + vertexOffset).ToArray())

                            ' Turns the bone's FBX transform into a WPF matrix so Point3D.Multiply
                            ' can move the local cube corners into model space.
                            Dim matrix = GetMatrix3d(bone.GetFBXTransformMatrix())
                            ' The local cube is scaled by 0.3 before the bone transform is
                            ' applied, so bones draw as small boxes around their position.
                            Dim scale As Double = 0.3
                            bonePositionList.AddRange(GeometryHelper.CreateCubePoints(Function(x, y, z)
                                                                                          ' Convert from right handed to left handed
                                                                                          Dim pos = Point3D.Multiply(New Point3D(x * scale, y * scale, z * scale), matrix)
                                                                                          Return GeometryHelper.CreatePos(pos.X, -pos.Y, pos.Z, Me.Center, Me._scale)
                                                                                      End Function))

                            ' A link box is drawn only for bones that have a parent. Its four +X
                            ' corners are placed by the parent's transform and its four -X corners
                            ' by this bone's transform, so the box stretches from the parent to
                            ' the child.
                            If bone.[Parent] IsNot Nothing Then
                                Dim vertexLinkOffset As Integer = boneLinkPositionList.Count
                                boneLinkTriangleIndexList.AddRange(GeometryHelper.CreateCubeTriangleIndices().[Select](Function(x) x + vertexLinkOffset).ToArray())
                                Dim parentMatrix As Matrix3D = GetMatrix3d(bone.[Parent].GetFBXTransformMatrix())
                                ' The link box is thinner than the bone cubes, using 0.1 against
                                ' 0.3.
                                Dim parentScale As Double = 0.1

                                Dim parentBonePoints As Point3D() = New Point3D() {
                                    New Point3D(parentScale, parentScale, parentScale), ' TopNorthEast
                                    New Point3D(parentScale, -parentScale, parentScale), ' TopSouthEast
                                    New Point3D(parentScale, parentScale, -parentScale), ' BottomNorthEast
                                    New Point3D(parentScale, -parentScale, -parentScale)} ' BottomSouthEast

                                Dim boneLinkPoints As Point3D() = New Point3D() {
                                    New Point3D(-parentScale, parentScale, parentScale), ' TopNorthWest
                                    New Point3D(-parentScale, -parentScale, parentScale), ' TopSouthWest
                                    New Point3D(-parentScale, parentScale, -parentScale), ' BottomNorthWest
                                    New Point3D(-parentScale, -parentScale, -parentScale)} ' BottomSouthWest

                                ' The parent-end corners are added first and the child-end corners
                                ' after them. The cube index list, offset by vertexLinkOffset,
                                ' assumes this order of eight points for each link.
                                For i As Integer = 0 To 3
                                    Dim add As Point3D = Point3D.Multiply(parentBonePoints(i), parentMatrix)
                                    ' Y is flipped and the point is passed with the centre and
                                    ' scale, putting links in the same space as the bone cubes and
                                    ' the sections.
                                    boneLinkPositionList.Add(GeometryHelper.CreatePos(add.X, -add.Y, add.Z, Me.Center, Me._scale))
                                Next

                                For i0 As Integer = 0 To 3
                                    Dim add As Point3D = Point3D.Multiply(boneLinkPoints(i0), matrix)
                                    boneLinkPositionList.Add(GeometryHelper.CreatePos(add.X, -add.Y, add.Z, Me.Center, Me._scale))
                                Next

                            End If
                        Next

                        Me._bonePositions = New Point3DCollection(bonePositionList)
                        Me._boneTriangleIndices = New Int32Collection(boneTriangleIndexList)

                        Me._boneLinkPositions = New Point3DCollection(boneLinkPositionList)
                        Me._boneLinkTriangleIndices = New Int32Collection(boneLinkTriangleIndexList)

                        ' Bone-weight statistics are gathered only in Debug mode or any mode
                        ' ranked above it.
                        If Workspace.Mode >= Mode.Debug Then
                            Me._ShowBoneWeightInfo = True

                            Dim vertexBoneWeights = value.GetMeshData().GeometryData.VertexBoneWeights

                            If vertexBoneWeights IsNot Nothing Then
                                ' For each vertex, the weight bytes of all its bone influences are
                                ' summed, and the number of influences is counted.
                                Dim weightSums As Integer() = vertexBoneWeights.Select(Function(x) x.Value.Sum(Function(y) y.BoneWeightByte)).ToArray()
                                Dim weightCounts As Integer() = vertexBoneWeights.Select(Function(x) x.Value.Count()).ToArray()

                                ' A minimum influence count is recorded only when every vertex has
                                ' a weight entry. Otherwise MinVertexWeightCount stays 0 and is
                                ' reported as invalid.
                                If vertexBoneWeights.Keys.Count() >= value.GetGeometryData().Vertices.Count() Then
                                    Me._MinVertexWeightCount = weightCounts.Min()
                                End If

                                Me._IsMinVertexWeightCountValid = Me.MinVertexWeightCount > 0
                                Me._MaxVertexWeightCount = value.GetMaxVertexWeightCount()
                                ' Valid only when the level's declared maximum influence count
                                ' equals the largest count actually seen on any vertex.
                                Me._IsMaxVertexWeightCountValid = Me.MaxVertexWeightCount = weightCounts.Max()

                                Dim minWeight As Integer = weightSums.Min()
                                ' Byte weights are expressed as fractions of 255. A vertex whose
                                ' bytes sum to 255 has a total of 1.0, and only that exact total
                                ' counts as valid. For example, a minimum sum of 250 gives about
                                ' 0.98 and marks the minimum invalid.
                                Me._MinVertexWeightSum = minWeight / Byte.MaxValue
                                Me._IsMinVertexWeightSumValid = minWeight = Byte.MaxValue

                                Dim maxWeight As Integer = weightSums.Max()
                                Me._MaxVertexWeightSum = maxWeight / Byte.MaxValue
                                Me._IsMaxVertexWeightSumValid = maxWeight = Byte.MaxValue
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Me.ErrorMessage = ex.Message
            End Try

            ' Detailed info is shown only in Development mode, which is stricter than the Debug
            ' check used for bone weights.
            Me._ShowDetailInfo = Workspace.Mode = Mode.Development
            ' The command is created even when loading failed. Its can-execute check then blocks
            ' it through ErrorMessage and IsLoaded.
            Me.ExportFBXCommand = New AsyncRelayCommand(AddressOf Me.ExportFBXCommandExecuteAsync, AddressOf Me.ExportFBXCommandCanExectute)
            ' The first call always applies, because _currentIsYUpValue is still Nothing. It sets
            ' the camera, lights, far plane and an empty transform group.
            Me.UpdateAxes()
        End Sub

        ''' <summary>
        ''' Copies the sixteen fields of a System.Numerics matrix in the same row order. The fourth
        ''' row lands in the Matrix3D offset slots, so the translation carries over and both types
        ''' multiply points as row vectors.
        ''' </summary>
        Private Shared Function GetMatrix3d(ByVal m As System.Numerics.Matrix4x4) As Matrix3D
            Return New Matrix3D(m.M11, m.M12, m.M13, m.M14, m.M21, m.M22, m.M23, m.M24, m.M31, m.M32, m.M33, m.M34, m.M41, m.M42, m.M43, m.M44)
        End Function

        Private _Name As String
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _ExportFBXCommand As ICommand
        Public Property ExportFBXCommand As ICommand
            Get
                Return _ExportFBXCommand
            End Get
            Set(ByVal value As ICommand)
                _ExportFBXCommand = value
            End Set
        End Property


        Private _VertexType As VertexType
        Public ReadOnly Property VertexType As VertexType
            Get
                Return _VertexType
            End Get
        End Property

        Private _UVType As UVType
        Public ReadOnly Property UVType As UVType
            Get
                Return _UVType
            End Get
        End Property

        Private _NormalType As NormalType
        Public ReadOnly Property NormalType As NormalType
            Get
                Return _NormalType
            End Get
        End Property

        Private _ShowDetailInfo As Boolean
        Public ReadOnly Property ShowDetailInfo As Boolean
            Get
                Return _ShowDetailInfo
            End Get
        End Property

        ''' <summary>
        ''' One selector per UV channel, built in the constructor. It stays Nothing if geometry had
        ''' no vertices or failed to load.
        ''' </summary>
        Private _UVSets As IEnumerable(Of LODUVIndexViewModel)
        Public ReadOnly Property UVSets As IEnumerable(Of LODUVIndexViewModel)
            Get
                Return _UVSets
            End Get
        End Property

        Private _UVSetCount As Integer
        Public ReadOnly Property UVSetCount As Integer
            Get
                Return _UVSetCount
            End Get
        End Property

        Private _HasBinormals As Boolean
        Public ReadOnly Property HasBinormals As Boolean
            Get
                Return _HasBinormals
            End Get
        End Property

        ''' <summary>
        ''' Set by InitializeSections, which also raises the change notification, so it is 0 until a
        ''' derived class has called that method.
        ''' </summary>
        Private _MeshSectionsCount As Integer
        Public ReadOnly Property MeshSectionsCount As Integer
            Get
                Return _MeshSectionsCount
            End Get
        End Property

        Private _HasEdges As Boolean
        Public ReadOnly Property HasEdges As Boolean
            Get
                Return _HasEdges
            End Get
        End Property

        Private _EdgeCount As Integer
        Public ReadOnly Property EdgeCount As Integer
            Get
                Return _EdgeCount
            End Get
        End Property

        Private _VertexColorSetCount As Integer
        Public ReadOnly Property VertexColorSetCount As Integer
            Get
                Return _VertexColorSetCount
            End Get
        End Property

        Private _ShowBoneWeightInfo As Boolean
        Public ReadOnly Property ShowBoneWeightInfo As Boolean
            Get
                Return _ShowBoneWeightInfo
            End Get
        End Property

        ''' <summary>
        ''' Filled only in Debug mode, and only when every vertex has weight data. The validity
        ''' flags below default to True so that nothing is flagged when statistics were never
        ''' gathered.
        ''' </summary>
        Private _MinVertexWeightCount As Integer
        Public ReadOnly Property MinVertexWeightCount As Integer
            Get
                Return _MinVertexWeightCount
            End Get
        End Property

        Private _IsMinVertexWeightCountValid As Boolean = True
        Public ReadOnly Property IsMinVertexWeightCountValid As Boolean
            Get
                Return _IsMinVertexWeightCountValid
            End Get
        End Property

        Private _MaxVertexWeightCount As Integer
        Public ReadOnly Property MaxVertexWeightCount As Integer
            Get
                Return _MaxVertexWeightCount
            End Get
        End Property

        Private _IsMaxVertexWeightCountValid As Boolean = True
        Public ReadOnly Property IsMaxVertexWeightCountValid As Boolean
            Get
                Return _IsMaxVertexWeightCountValid
            End Get
        End Property


        Private _MinVertexWeightSum As Double
        Public ReadOnly Property MinVertexWeightSum As Double
            Get
                Return _MinVertexWeightSum
            End Get
        End Property

        Private _IsMinVertexWeightSumValid As Boolean = True
        Public ReadOnly Property IsMinVertexWeightSumValid As Boolean
            Get
                Return _IsMinVertexWeightSumValid
            End Get
        End Property

        Private _MaxVertexWeightSum As Double
        Public ReadOnly Property MaxVertexWeightSum As Double
            Get
                Return _MaxVertexWeightSum
            End Get
        End Property

        Private _IsMaxVertexWeightSumValid As Boolean = True
        Public ReadOnly Property IsMaxVertexWeightSumValid As Boolean
            Get
                Return _IsMaxVertexWeightSumValid
            End Get
        End Property

        Public ReadOnly Property HasVertexColor As Boolean
            Get
                Return Me.VertexColorSetCount > 0
            End Get
        End Property

        ''' <summary>
        ''' True when at least one section reports IsNullMaterial. It is set by InitializeSections.
        ''' </summary>
        Private _HasNullMaterials As Boolean

        Public ReadOnly Property HasNullMaterials As Boolean
            Get
                Return _HasNullMaterials
            End Get
        End Property

        ''' <summary>
        ''' Setting True or False writes that value into every section's IsVisible, with the
        ''' per-section handler muted. Setting Nothing only records the mixed state and leaves the
        ''' sections unchanged.
        ''' </summary>
        Public Property AreAllSectionsVisible As Boolean?
            Get
                Return _areAllSectionsVisible
            End Get
            Set(value As Boolean?)

                ' Nullable.Compare treats two Nothing values as equal, so repeating the same
                ' value, including Nothing, raises no notifications.
                If Nullable.Compare(_areAllSectionsVisible, value) <> 0 Then
                    _areAllSectionsVisible = value

                    If value.HasValue Then
                        _isSectionVisibilityUpdating = True
                        _meshSections.ForEach(Sub(x) x.IsVisible = value.Value)
                        _isSectionVisibilityUpdating = False
                    End If

                    OnPropertyChanged(NameOf(AreAllSectionsVisible))
                    OnPropertyChanged(NameOf(AreAllSectionsVisibleIndeterminate))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Lets the view tell the mixed state apart from False, since both are not True.
        ''' </summary>
        Public ReadOnly Property AreAllSectionsVisibleIndeterminate As Boolean
            Get

                Return Not _areAllSectionsVisible.HasValue
            End Get
        End Property

        ''' <summary>
        ''' Mirror of IsYUp over the same Shared flag. Changing it notifies both properties but
        ''' re-orients only this instance. Other instances pick up the change the next time their
        ''' own UpdateAxes runs.
        ''' </summary>
        Public Property IsZUp As Boolean
            Get
                Return Not LODViewModelBase(Of TSectionViewModel)._isYUp
            End Get
            Set(ByVal value As Boolean)
                If value <> Me.IsZUp Then
                    LODViewModelBase(Of TSectionViewModel)._isYUp = Not value
                    Me.OnPropertyChanged(NameOf(IsZUp))
                    Me.OnPropertyChanged(NameOf(IsYUp))
                    Me.UpdateAxes()
                End If
            End Set
        End Property

        Public Property IsYUp As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._isYUp
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._isYUp Then
                    LODViewModelBase(Of TSectionViewModel)._isYUp = value
                    Me.OnPropertyChanged(NameOf(IsYUp))
                    Me.OnPropertyChanged(NameOf(IsZUp))
                    Me.UpdateAxes()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Replaced by UpdateAxes with a new, empty group. RotateView then appends rotations to it.
        ''' </summary>
        Public Property Transform As Transform3DGroup Implements ILODViewModel.Transform
            Get
                Return Me._transformGroup
            End Get
            Private Set(ByVal value As Transform3DGroup)
                If Not Object.ReferenceEquals(value, Me._transformGroup) Then
                    Me._transformGroup = value
                    Me.OnPropertyChanged(NameOf(Transform))
                End If
            End Set
        End Property

        Public Property UpDirection As Vector3D
            Get
                Return Me._upDirection
            End Get
            Private Set(ByVal value As Vector3D)
                If value <> Me._upDirection Then
                    Me._upDirection = value
                    Me.OnPropertyChanged(NameOf(UpDirection))
                End If
            End Set
        End Property

        Public Property LightDirection As Vector3D
            Get
                Return Me._lightDirection
            End Get
            Private Set(ByVal value As Vector3D)
                If value <> Me._lightDirection Then
                    Me._lightDirection = value
                    Me.OnPropertyChanged(NameOf(LightDirection))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shared toggle. When it is off, the three axis-position properties return Nothing so the
        ''' viewport draws no axes.
        ''' </summary>
        Private Shared _showAxes As Boolean

        Public Property ShowAxes As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showAxes
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._showAxes Then
                    LODViewModelBase(Of TSectionViewModel)._showAxes = value
                    Me.OnPropertyChanged(NameOf(ShowAxes))
                    Me.OnPropertyChanged(NameOf(XAxisPositions))
                    Me.OnPropertyChanged(NameOf(YAxisPositions))
                    Me.OnPropertyChanged(NameOf(ZAxisPositions))
                    Me.OnPropertyChanged(NameOf(AxisTriangleIndices))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Lazily builds and caches the X-axis points once per constructed type. The same pattern
        ''' is used for Y and Z below.
        ''' </summary>
        Public ReadOnly Property XAxisPositions As Point3DCollection Implements ILODViewModel.XAxisPositions
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showAxes Then
                    Return Nothing
                End If

                If LODViewModelBase(Of TSectionViewModel)._xAxisPositions Is Nothing Then
                    LODViewModelBase(Of TSectionViewModel)._xAxisPositions = GeometryHelper.CreateAxisPositions(Axis.X)
                End If

                Return LODViewModelBase(Of TSectionViewModel)._xAxisPositions
            End Get
        End Property

        Public ReadOnly Property YAxisPositions As Point3DCollection Implements ILODViewModel.YAxisPositions
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showAxes Then
                    Return Nothing
                End If

                If LODViewModelBase(Of TSectionViewModel)._yAxisPositions Is Nothing Then
                    LODViewModelBase(Of TSectionViewModel)._yAxisPositions = GeometryHelper.CreateAxisPositions(Axis.Y)
                End If

                Return LODViewModelBase(Of TSectionViewModel)._yAxisPositions
            End Get
        End Property

        Public ReadOnly Property ZAxisPositions As Point3DCollection Implements ILODViewModel.ZAxisPositions
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showAxes Then
                    Return Nothing
                End If

                If LODViewModelBase(Of TSectionViewModel)._zAxisPositions Is Nothing Then
                    LODViewModelBase(Of TSectionViewModel)._zAxisPositions = GeometryHelper.CreateAxisPositions(Axis.Z)
                End If

                Return LODViewModelBase(Of TSectionViewModel)._zAxisPositions
            End Get
        End Property

        ''' <summary>
        ''' Not gated by ShowAxes. The axis geometry disappears because the positions become
        ''' Nothing, while the index list stays shared.
        ''' </summary>
        Public ReadOnly Property AxisTriangleIndices As Int32Collection Implements ILODViewModel.AxisTriangleIndices
            Get
                If LODViewModelBase(Of TSectionViewModel)._axisTriangleIndices Is Nothing Then
                    LODViewModelBase(Of TSectionViewModel)._axisTriangleIndices = GeometryHelper.CreateCubeTriangleIndices()
                End If

                Return LODViewModelBase(Of TSectionViewModel)._axisTriangleIndices
            End Get
        End Property

        Public ReadOnly Property HasBones As Boolean
            Get
                Return Me._hasBones
            End Get
        End Property

        Private Shared _showBones As Boolean
        ''' <summary>
        ''' Shared toggle that gates all four bone collections. It raises change notifications for
        ''' each of them so the bound geometry appears or clears together.
        ''' </summary>
        Public Property ShowBones As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showBones
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._showBones Then
                    LODViewModelBase(Of TSectionViewModel)._showBones = value
                    Me.OnPropertyChanged(NameOf(ShowBones))
                    Me.OnPropertyChanged(NameOf(BonePositions))
                    Me.OnPropertyChanged(NameOf(BoneTriangleIndices))
                    Me.OnPropertyChanged(NameOf(BoneLinkPositions))
                    Me.OnPropertyChanged(NameOf(BoneLinkTriangleIndices))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing when bones are hidden and also when this level has no bones, because the
        ''' field was never set.
        ''' </summary>
        Public ReadOnly Property BonePositions As Point3DCollection Implements ILODViewModel.BonePositions
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showBones Then
                    Return Nothing
                End If

                Return Me._bonePositions
            End Get
        End Property

        Public ReadOnly Property BoneTriangleIndices As Int32Collection Implements ILODViewModel.BoneTriangleIndices
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showBones Then
                    Return Nothing
                End If

                Return Me._boneTriangleIndices
            End Get
        End Property

        Public ReadOnly Property BoneLinkPositions As Point3DCollection Implements ILODViewModel.BoneLinkPositions
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showBones Then
                    Return Nothing
                End If

                Return Me._boneLinkPositions
            End Get
        End Property

        Public ReadOnly Property BoneLinkTriangleIndices As Int32Collection Implements ILODViewModel.BoneLinkTriangleIndices
            Get
                If Not LODViewModelBase(Of TSectionViewModel)._showBones Then
                    Return Nothing
                End If

                Return Me._boneLinkTriangleIndices
            End Get
        End Property

        ''' <summary>
        ''' Always True and has no setter. It is still copied into each section so that sections
        ''' share one normals setting.
        ''' </summary>
        Private Shared _showNormals As Boolean = True

        Public ReadOnly Property ShowNormals As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showNormals
            End Get
        End Property

        Private Shared _showTextures As Boolean = True
        ''' <summary>
        ''' Writes the Shared flag, pushes it into this instance's sections, and re-notifies the two
        ''' light colours because they depend on it. Sections of other instances receive the new
        ''' value when their InitializeAsync runs again.
        ''' </summary>
        Public Property ShowTextures As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showTextures
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._showTextures Then
                    LODViewModelBase(Of TSectionViewModel)._showTextures = value

                    If Me._meshSections IsNot Nothing Then
                        Me._meshSections.ToList().ForEach(Sub(x) x.ShowTextures = value)
                    End If

                    Me.OnPropertyChanged(NameOf(ShowTextures))
                    Me.OnPropertyChanged(NameOf(AddtionalDirectionLightColor))
                    Me.OnPropertyChanged(NameOf(AmbiantLight))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same propagation pattern as ShowTextures, without the lighting side effects.
        ''' </summary>
        Private Shared _showAlphaChannel As Boolean = False
        Public Property ShowAlphaChannel As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showAlphaChannel
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._showAlphaChannel Then
                    LODViewModelBase(Of TSectionViewModel)._showAlphaChannel = value

                    If Me._meshSections IsNot Nothing Then
                        Me._meshSections.ToList().ForEach(Sub(x) x.ShowAlphaChannel = value)
                    End If

                    Me.OnPropertyChanged(NameOf(ShowAlphaChannel))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same propagation pattern, and it is also copied into each new section by
        ''' InitializeSections.
        ''' </summary>
        Private Shared _showNullMaterials As Boolean = False
        Public Property ShowNullMaterials As Boolean
            Get
                Return LODViewModelBase(Of TSectionViewModel)._showNullMaterials
            End Get
            Set(ByVal value As Boolean)
                If value <> LODViewModelBase(Of TSectionViewModel)._showNullMaterials Then
                    LODViewModelBase(Of TSectionViewModel)._showNullMaterials = value

                    If Me._meshSections IsNot Nothing Then
                        Me._meshSections.ToList().ForEach(Sub(x) x.ShowNullMaterials = value)
                    End If

                    Me.OnPropertyChanged(NameOf(ShowNullMaterials))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set to True by InitializeAsync only after all vertices and textures have loaded. It
        ''' enables export and switches the lights on.
        ''' </summary>
        Public Property IsLoaded As Boolean
            Get
                Return Me._isLoaded
            End Get
            Set(ByVal value As Boolean)
                If value <> Me._isLoaded Then
                    Me._isLoaded = value
                    Me.OnPropertyChanged(NameOf(IsLoaded))
                    Me.OnPropertyChanged(NameOf(AddtionalDirectionLightColor))
                    Me.OnPropertyChanged(NameOf(AmbiantLight))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The directional light is white only when textures are shown and loaded. Otherwise it is
        ''' black and the model renders dark.
        ''' </summary>
        Public ReadOnly Property AddtionalDirectionLightColor As Color
            Get

                If ShowTextures AndAlso IsLoaded Then
                    Return Colors.White
                Else
                    Return Colors.Black
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same rule as the directional light, using dark grey in place of white.
        ''' </summary>
        Public ReadOnly Property AmbiantLight As Color
            Get

                If ShowTextures AndAlso IsLoaded Then
                    Return Colors.DarkGray
                Else
                    Return Colors.Black
                End If
            End Get
        End Property
        ''' <summary>
        ''' Exposes the internal list directly. Callers see the sections in creation order, which
        ''' matches the section index passed to CreateMeshSectionViewModel.
        ''' </summary>
        Public ReadOnly Property MeshSections As IEnumerable(Of IMeshSectionViewModel) Implements ILODViewModel.MeshSections
            Get
                Return Me._meshSections
            End Get
        End Property

        ''' <summary>
        ''' Centre of the rescaled bounding box, with Y negated. It is passed to every section and
        ''' to CreatePos so that all geometry is placed relative to it.
        ''' </summary>
        Private _Center As Point3D
        Public ReadOnly Property Center As Point3D
            Get
                Return Me._Center
            End Get
        End Property


        ''' <summary>
        ''' Public setter so the view can move the camera. UpdateAxes and ZoomView also write it.
        ''' </summary>
        Public Property CameraPosition As Point3D
            Get

                Return Me._cameraPosition
            End Get
            Set(ByVal value As Point3D)
                If Me._cameraPosition <> value Then
                    Me._cameraPosition = value
                    Me.OnPropertyChanged(NameOf(CameraPosition))
                End If
            End Set
        End Property

        Public Property LookDirection As Vector3D
            Get
                Return Me._lookDirection
            End Get
            Set(ByVal value As Vector3D)
                If Me._lookDirection <> value Then
                    Me._lookDirection = value
                    Me.OnPropertyChanged(NameOf(LookDirection))
                End If
            End Set
        End Property

        Public Property FarPlaneDistance As Double
            Get
                Return Me._farPlaneDistance
            End Get
            Private Set(ByVal value As Double)
                If Me._farPlaneDistance <> value Then
                    Me._farPlaneDistance = value
                    Me.OnPropertyChanged(NameOf(FarPlaneDistance))
                End If
            End Set
        End Property


        Private _VertexCount As Integer
        Public ReadOnly Property VertexCount As Integer
            Get
                Return _VertexCount
            End Get
        End Property

        Private _FaceCount As Integer
        Public ReadOnly Property FaceCount As Integer
            Get
                Return _FaceCount
            End Get
        End Property

        ''' <summary>
        ''' String inequality in VB treats Nothing and the empty string as equal, so clearing an
        ''' empty message raises nothing. HasError is re-notified together with the message.
        ''' </summary>
        Public Property ErrorMessage As String
            Get
                Return Me._errorMessage
            End Get
            Private Set(ByVal value As String)
                If value <> Me._errorMessage Then
                    Me._errorMessage = value
                    Me.OnPropertyChanged(NameOf(ErrorMessage))
                    Me.OnPropertyChanged(NameOf(HasError))
                End If
            End Set
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(Me.ErrorMessage)
            End Get
        End Property

        ''' <summary>
        ''' Scales the camera position and far plane by (1 + ratio) about the origin. For example, a
        ''' camera at (0, 0, 3) with far plane 6 and ratio 0.1 moves to (0, 0, 3.3) with far plane
        ''' 6.6, while a negative ratio moves the camera closer.
        ''' </summary>
        Public Sub ZoomView(ByVal ratio As Decimal) Implements ILODViewModel.ZoomView
            Me.CameraPosition = New Media3D.Point3D(Me.CameraPosition.X + Me.CameraPosition.X * ratio, Me.CameraPosition.Y + Me.CameraPosition.Y * ratio, Me.CameraPosition.Z + Me.CameraPosition.Z * ratio)
            Me.FarPlaneDistance = Me.FarPlaneDistance + Me.FarPlaneDistance * ratio
            Me.OnPropertyChanged(NameOf(FarPlaneDistance))
        End Sub

        ''' <summary>
        ''' The rotation axis lies in the screen plane for the current orientation. It is the XY
        ''' plane when Y is up (camera looking along -Z) and the XZ plane when Z is up (camera
        ''' looking along +Y). The length of 4 does not affect the quaternion, and the angle is
        ''' converted from radians to degrees.
        ''' </summary>
        Public Sub RotateView(ByVal axisAngle As Double, ByVal rotationAngle As Double) Implements ILODViewModel.RotateView
            Dim rotationAxis As Vector3D = New Vector3D()

            If Me.IsZUp Then
                rotationAxis = New Vector3D(Math.Cos(axisAngle) * 4, 0, Math.Sin(axisAngle) * 4)
            Else
                rotationAxis = New Vector3D(Math.Cos(axisAngle) * 4, Math.Sin(axisAngle) * 4, 0)
            End If

            Dim q = New Quaternion(rotationAxis, rotationAngle * 180 / Math.PI)
            Dim rotation As New QuaternionRotation3D(q)
            ' Each call appends another rotation, so rotations accumulate until UpdateAxes
            ' replaces the group.
            Me._transformGroup.Children.Add(New RotateTransform3D(rotation))
        End Sub

        ''' <summary>
        ''' Positions the camera at distance _range along +Z when Y is up, or along -Y when Z is up,
        ''' looking back through the origin, with the far plane at twice that distance. It returns
        ''' early when this instance already shows the current orientation, which keeps user
        ''' rotations intact.
        ''' </summary>
        Public Sub UpdateAxes() Implements ILODViewModel.UpdateAxes
            If Me._currentIsYUpValue.HasValue AndAlso Me._currentIsYUpValue.Value = LODViewModelBase(Of TSectionViewModel)._isYUp Then
                Return
            End If

            If LODViewModelBase(Of TSectionViewModel)._isYUp Then
                Me.UpDirection = New Vector3D(0, 1, 0)
                Me.LightDirection = New Vector3D(-1, -1, -1)

                Me.CameraPosition = New Point3D(0, 0, _range)

                Me.LookDirection = New Vector3D(0, 0, -1 * _range)
            Else
                Me.UpDirection = New Vector3D(0, 0, 1)
                Me.LightDirection = New Vector3D(1, 1, -1)

                Me.CameraPosition = New Point3D(0, -1 * _range, 0)

                Me.LookDirection = New Vector3D(0, 1 * _range, 0)
            End If

            Me.Transform = New Transform3DGroup()
            Me.FarPlaneDistance = _range * 2

            Me._currentIsYUpValue = LODViewModelBase(Of TSectionViewModel)._isYUp
        End Sub

        ''' <summary>
        ''' Must be called by the derived class once it can create sections. Each section is created
        ''' with the shared centre and scale, given the current Shared display flags and UV index,
        ''' and watched for visibility changes. If a section throws, the sections created so far
        ''' remain and the error becomes ErrorMessage.
        ''' </summary>
        Protected Sub InitializeSections()
            Try
                Dim sections As IEnumerable(Of IMeshSectionAdapter) = Me._value.GetMeshSections()

                For i = 0 To sections.Count() - 1
                    Dim section As IMeshSectionAdapter = sections.ElementAtOrDefault(i)
                    Dim sectionViewModel As TSectionViewModel = Me.CreateMeshSectionViewModel(i, section, Me._externalStorageResolver, Me.Center, Me._scale)
                    sectionViewModel.ShowTextures = LODViewModelBase(Of TSectionViewModel)._showTextures
                    sectionViewModel.ShowAlphaChannel = LODViewModelBase(Of TSectionViewModel)._showAlphaChannel
                    sectionViewModel.ShowNormals = LODViewModelBase(Of TSectionViewModel)._showNormals
                    sectionViewModel.ShowNullMaterials = LODViewModelBase(Of TSectionViewModel)._showNullMaterials
                    sectionViewModel.UVIndex = Me._uvIndex
                    AddHandler sectionViewModel.PropertyChanged, AddressOf Me.OnMeshSectionPropertyChanged

                    _meshSections.Add(sectionViewModel)
                Next

                Me._MeshSectionsCount = Me._meshSections.Count

                ' HasNullMaterials is computed only here, after every section has been created.
                Me._HasNullMaterials = Me._meshSections.Any(Function(x) x.IsNullMaterial)

                Me.OnPropertyChanged(NameOf(MeshSectionsCount))
                Me.OnPropertyChanged(NameOf(HasNullMaterials))
            Catch ex As Exception
                Me.ErrorMessage = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Unsubscribes from each section before disposing it, so a disposed section cannot call
        ''' back into this instance. The ToList copies keep the loops independent of the collections
        ''' they walk.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If Me.UVSets IsNot Nothing Then
                Me.UVSets.ToList().ForEach(Sub(x) x.Dispose())
            End If

            If Me._meshSections IsNot Nothing Then
                Me._meshSections.ToList().ForEach(Sub(x)
                                                      RemoveHandler x.PropertyChanged, AddressOf Me.OnMeshSectionPropertyChanged
                                                      x.Dispose()
                                                  End Sub)
            End If

            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Recomputes the tri-state summary from all sections whenever one changes visibility,
        ''' except during a bulk update from AreAllSectionsVisible. With no sections, All returns
        ''' True, so the summary becomes True.
        ''' </summary>
        Private Sub OnMeshSectionPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If Not Me._isSectionVisibilityUpdating AndAlso e.PropertyName = "IsVisible" Then

                If Me._meshSections.All(Function(x) x.IsVisible) Then
                    Me._areAllSectionsVisible = True
                ElseIf Me._meshSections.All(Function(x) Not x.IsVisible) Then
                    Me._areAllSectionsVisible = False
                Else
                    Me._areAllSectionsVisible = Nothing
                End If

                Me.OnPropertyChanged(NameOf(MeshSections))
                Me.OnPropertyChanged(NameOf(AreAllSectionsVisible))
                Me.OnPropertyChanged(NameOf(AreAllSectionsVisibleIndeterminate))
            End If
        End Sub

        ''' <summary>
        ''' Min and Max throw on an empty sequence, and the constructor checks for vertices before
        ''' calling this.
        ''' </summary>
        Private Function GetBoundaries(ByVal points As IEnumerable(Of FVector), ByVal valueSelector As Func(Of FVector, Single)) As Boundaries
            Dim min As Single = points.Min(valueSelector)
            Dim max As Single = points.Max(valueSelector)
            Return New Boundaries(min, max)
        End Function

        ''' <summary>
        ''' Returns the largest of the three extents, which the constructor uses to scale the model
        ''' to unit size.
        ''' </summary>
        Private Function GetMaxSize(ByVal boundX As Boundaries, ByVal boundY As Boundaries, ByVal boundZ As Boundaries) As Single
            Dim sizeX = boundX.Size
            Dim sizeY = boundY.Size

            Dim sizeZ = boundZ.Size

            Return Math.Max(sizeZ, Math.Max(sizeX, sizeY))
        End Function

        ''' <summary>
        ''' Export is allowed only after a successful load, while no other busy operation runs, and
        ''' when no error message is set.
        ''' </summary>
        Private Function ExportFBXCommandCanExectute() As Boolean
            Return Me._isLoaded AndAlso Not Me.Busyness.IsBusy AndAlso String.IsNullOrEmpty(Me._errorMessage)
        End Function

        ''' <summary>
        ''' Resolves the service from the locator on every access instead of caching it.
        ''' </summary>
        Private ReadOnly Property Busyness As IBusynessService
            Get
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        ''' <summary>
        ''' Derived classes build their concrete section view model here, receiving the index, the
        ''' section adapter, the resolver and the shared centre and scale.
        ''' </summary>
        Protected MustOverride Function CreateMeshSectionViewModel(ByVal index As Integer, ByVal meshSection As IMeshSectionAdapter, ByVal externalStorageResolver As IExternalStorageResolver, ByVal center As Point3D, ByVal scale As Single) As TSectionViewModel
        ''' <summary>
        ''' The display flags are re-copied into the sections on every call, even after
        ''' initialisation, to pick up changes made through another instance. Loading runs once: all
        ''' vertices first, then all textures. _isInitialized is set even after a failure, so a
        ''' failed load is not retried and IsLoaded stays False.
        ''' </summary>
        Public Async Function InitializeAsync() As Task
            For Each section In Me._meshSections
                section.ShowAlphaChannel = LODViewModelBase(Of TSectionViewModel)._showAlphaChannel
                section.ShowTextures = LODViewModelBase(Of TSectionViewModel)._showTextures
                section.ShowNormals = LODViewModelBase(Of TSectionViewModel)._showNormals
            Next

            If Me._isInitialized Then
                Return
            End If

            Try
                For Each section In Me._meshSections
                    Await section.InitVertices(Me.Center, Me._scale)
                Next

                For Each section In Me._meshSections
                    Await section.InitTextures()
                Next

                Me.IsLoaded = True
            Catch ex As Exception
                Me.ErrorMessage = ex.Message
            End Try

            Me._isInitialized = True
        End Function

        ''' <summary>
        ''' Asks for a target path through a save dialog, then writes the mesh data and textures as
        ''' FBX on a worker thread while the busy indicator shows. The chosen folder is saved so the
        ''' next dialog opens there.
        ''' </summary>
        Private Async Function ExportFBXCommandExecuteAsync() As Task
            Try
                Dim extension As String = ".fbx"

                Dim saveFileDialog As CommonSaveFileDialog = New CommonSaveFileDialog()

                saveFileDialog.Title = "Save FBX"

                ' The remembered folder is used only if it is set and still exists.
                If Not String.IsNullOrEmpty(My.Settings.FBXFolder) AndAlso Directory.Exists(My.Settings.FBXFolder) Then
                    saveFileDialog.InitialDirectory = My.Settings.FBXFolder
                    saveFileDialog.DefaultDirectory = My.Settings.FBXFolder
                End If

                Dim lodText As String = String.Empty

                ' The level suffix is added only when the mesh has more than one level. For
                ' example, level index 1 gives the suffix ".LOD1", and a single-level mesh gets no
                ' suffix.
                If Me._mesh.GetLODs().Count() > 1 Then
                    lodText = $".LOD{Me._value.LODIndex}"
                End If

                ' The base name without extension is passed to the FBX writer below, separately
                ' from the dialog's default file name.
                Dim filenameWOExension As String = $"{Me._mesh.ObjectId.ObjectName}{lodText}"

                Dim fileName = Me._mesh.ObjectId.GetFileName(lodText, extension)

                saveFileDialog.DefaultFileName = fileName
                saveFileDialog.Filters.Add(New CommonFileDialogFilter("FBX file", extension))

                saveFileDialog.DefaultExtension = extension

                Dim result As CommonFileDialogResult = saveFileDialog.ShowDialog()

                If result = CommonFileDialogResult.Ok Then
                    Me.Busyness.SetBusyness("Exporting FBX...")
                    ' The settings update and the whole FBX write run off the UI thread. The
                    ' dialog's file name is read from inside the worker.
                    Await Task.Run(Sub()
                                       Dim fi As System.IO.FileInfo = New System.IO.FileInfo(saveFileDialog.FileName)
                                       My.Settings.FBXFolder = fi.Directory.FullName
                                       My.Settings.Save()

                                       ' The texture writer receives this level, the resolver and
                                       ' a bitmap-saving callback, so textures can be written
                                       ' alongside the FBX file.
                                       Dim fbx = New FBXFile()

                                       fbx.Write(fi, filenameWOExension, Me._value.GetMeshData(), New TextureWriter(Me._value, Me._externalStorageResolver, AddressOf TextureConverter.SaveBitmap))
                                   End Sub)

                    Me.Busyness.SetIdleness()
                End If

            Catch ex As Exception
                ' Any failure, whether in the dialog or during the write, is shown to the user
                ' with its stack trace instead of being rethrown.
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' Runs on every path, so the busy indicator is cleared even when the export throws
                ' or the dialog is cancelled.
                Me.Busyness.SetIdleness()
            End Try
        End Function
    End Class
End Namespace
