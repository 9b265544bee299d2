' Presents one mesh section to a WPF 3D view. The constructor resolves the section's material and
' builds its name and summary text. InitVertices and InitTextures later load geometry and texture
' data on a worker task, then publish it as WPF collections and a bitmap. The display toggles
' never touch the section data directly: the getters filter the stored collections, and the alpha,
' normal and UV setters re-run factory delegates that the two Init methods stored, which read the
' current flags when invoked. InitTextures relies on the material that InitMaterial resolved.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Meshes.DiffuseMaterialResolvers
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.ExternalStorages

Namespace Meshes.Renders

    ''' <summary>
    ''' Derived classes reach the section adapter through the protected field. Changes are announced
    ''' through the base class's OnPropertyChanged so that bindings re-read the filtered getters.
    ''' </summary>
    Public MustInherit Class MeshSectionViewModelBase
        Inherits ViewModelBase
        Implements IMeshSectionViewModel

        Protected ReadOnly _meshSection As IMeshSectionAdapter

        ''' <summary>
        ''' Passed to the mipmap lookup and the image data read in InitTextures; the constructor
        ''' does not check it for Nothing.
        ''' </summary>
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver

        ''' <summary>
        ''' True only when a material reference exists and points to a null object. A missing
        ''' reference leaves it False, so the ShowNullMaterials filter does not hide such sections.
        ''' </summary>
        Private _isNullMaterial As Boolean

        Private _positions As Point3DCollection
        Private _triangleIndices As Int32Collection
        Private _textureCoordinates As PointCollection
        ''' <summary>
        ''' Set by InitTextures; the UVIndex setter invokes it again so the coordinates follow the
        ''' current _uvIndex.
        ''' </summary>
        Private _textureCoordinatesFactory As Func(Of PointCollection)
        ''' <summary>
        ''' Set by InitVertices; it yields Nothing unless _showNormals is on and the section has
        ''' normals, so invoking it after a toggle either builds or clears Normals.
        ''' </summary>
        Private _normalsFactory As Func(Of Vector3DCollection)
        Private _normals As Vector3DCollection
        Private _texture As System.Windows.Media.Imaging.BitmapImage
        Private _showTextures As Boolean
        Private _showAlphaChannel As Boolean
        Private _showNormals As Boolean
        Private _showNullMaterials As Boolean
        Private _uvIndex As Integer
        ''' <summary>
        ''' Set by InitTextures; the ShowAlphaChannel setter invokes it again, and the decoding
        ''' variant reads _showAlphaChannel at that moment.
        ''' </summary>
        Private _textureFactory As Func(Of System.Windows.Media.Imaging.BitmapImage)
        Private _isVisible As Boolean = True
        ''' <summary>
        ''' Holds the result from InitMaterial; InitTextures reads its Texture and ReferenceType.
        ''' </summary>
        Private _diffuseTexture As ResolvingResult
        ''' <summary>
        ''' A white with alpha 0x18 out of 0xFF (about 9% opaque), which SolidBrush returns for
        ''' hidden sections.
        ''' </summary>
        Private Shared _hiddenColor As Color
        Shared Sub New()
            _hiddenColor = New Color()
            _hiddenColor.A = &H18
            _hiddenColor.R = &HFF
            _hiddenColor.G = &HFF
            _hiddenColor.B = &HFF
        End Sub
        Public Sub New(index As Integer, meshSection As IMeshSectionAdapter, externalStorageResolver As IExternalStorageResolver, center As Point3D, scale As Single)
            If meshSection Is Nothing Then Throw New ArgumentNullException(NameOf(meshSection))
            _meshSection = meshSection
            _externalStorageResolver = externalStorageResolver
            ' Must be set before InitMaterial, whose summary text reads Index.
            _Index = index
            ' Only the material is resolved here; geometry and textures stay empty until
            ' InitVertices and InitTextures are awaited.
            InitMaterial()
        End Sub

        ''' <summary>
        ''' Can be called again. It does not rebuild the texture, so InitTextures has to run again
        ''' before a newly resolved material's image appears.
        ''' </summary>
        Public Sub InitMaterial()
            _diffuseTexture = _meshSection.ResolveMaterial()
            _isNullMaterial = _meshSection.MaterialReference IsNot Nothing AndAlso _meshSection.MaterialReference.IsNull

            ' Three cases are handled: no reference, a null reference, and a real reference. With
            ' no reference but an index present, the name keeps the index and the summary reports
            ' it as out of range.
            Dim materialText As String = Nothing
            If _meshSection.MaterialReference Is Nothing Then
                If _meshSection.MaterialIndex.HasValue Then
                    _MaterialName = String.Format("Material index {0}", _meshSection.MaterialIndex.Value)
                    materialText = "index out of range"
                Else
                    _MaterialName = "Invalid Material"
                    materialText = _MaterialName
                End If
            ElseIf _meshSection.MaterialReference.IsNull Then
                _MaterialName = "[NULL]"
                materialText = _MaterialName
            Else
                _MaterialName = _meshSection.MaterialReference.ReferenceName
                materialText = _meshSection.MaterialReference.ToString()
            End If

            ' Example: section 2 with MaterialIndex 1, 120 vertices, RigidVertexCount 80 with
            ' chunk storage and 40 faces gives the lines "Mesh section 2", "Material[1]: <text>",
            ' "Vertices: 120", "Rigid vertices: 80 (stored in chunk)", "Faces: 40".
            _Summary = String.Format("Mesh section {0}", Index)
            If _meshSection.MaterialIndex.HasValue Then
                _Summary &= $"{Environment.NewLine}Material[{_meshSection.MaterialIndex.Value}]: "
            Else
                _Summary &= $"{Environment.NewLine}Material: "
            End If
            _Summary &= materialText
            _Summary &= $"{Environment.NewLine}Vertices: {_meshSection.VertexCount}"
            ' The rigid and soft counts appear only when the adapter supplies them; the chunk note
            ' is appended to each count that is shown.
            If _meshSection.RigidVertexCount.HasValue Then
                _Summary &= $"{Environment.NewLine}Rigid vertices: {_meshSection.RigidVertexCount}"
                If _meshSection.StoresSoftAndRigidVertices.HasValue AndAlso _meshSection.StoresSoftAndRigidVertices.Value Then
                    _Summary &= " (stored in chunk)"
                End If
            End If
            If _meshSection.SoftVertexCount.HasValue Then
                _Summary &= $"{Environment.NewLine}Soft vertices: {_meshSection.SoftVertexCount}"
                If _meshSection.StoresSoftAndRigidVertices.HasValue AndAlso _meshSection.StoresSoftAndRigidVertices.Value Then
                    _Summary &= " (stored in chunk)"
                End If
            End If
            _Summary &= $"{Environment.NewLine}Faces: {_meshSection.FaceCount}"

            OnPropertyChanged(NameOf(MaterialName))
            OnPropertyChanged(NameOf(Summary))

            ' IsNullMaterial may have changed, and it decides what Positions and TriangleIndices
            ' return, so the geometry is announced again.
            OnPropertyChanged(NameOf(Positions))
            OnPropertyChanged(NameOf(TriangleIndices))
            OnPropertyChanged(NameOf(IsNullMaterial))
            OnPropertyChanged(NameOf(IsVisible))
        End Sub

        Private _Index As Integer

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        Private _MaterialName As String

        Public ReadOnly Property MaterialName As String
            Get
                Return _MaterialName
            End Get
        End Property

        Private _Summary As String

        Public ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        Public Property IsVisible As Boolean Implements IMeshSectionViewModel.IsVisible
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                ' Hiding keeps the geometry but drops the texture and switches SolidBrush to the
                ' faint colour, so every dependent binding is refreshed together.
                If value <> _isVisible Then
                    _isVisible = value

                    OnPropertyChanged(NameOf(IsVisible))
                    OnPropertyChanged(NameOf(Positions))
                    OnPropertyChanged(NameOf(TriangleIndices))
                    OnPropertyChanged(NameOf(TextureCoordinates))
                    OnPropertyChanged(NameOf(Texture))
                    OnPropertyChanged(NameOf(SolidBrush))
                End If
            End Set
        End Property

        Public ReadOnly Property Positions As Point3DCollection Implements IMeshSectionViewModel.Positions
            Get
                ' Null-material sections return no geometry unless ShowNullMaterials is on. The
                ' stored collections are kept, so toggling back needs no rebuild.
                If Not _showNullMaterials AndAlso _isNullMaterial Then Return Nothing
                Return _positions
            End Get
        End Property

        Public ReadOnly Property TriangleIndices As Int32Collection Implements IMeshSectionViewModel.TriangleIndices
            Get
                If Not _showNullMaterials AndAlso _isNullMaterial Then Return Nothing
                Return _triangleIndices
            End Get
        End Property

        Public ReadOnly Property Normals As Vector3DCollection Implements IMeshSectionViewModel.Normals
            Get
                Return _normals
            End Get
        End Property

        Public ReadOnly Property TextureCoordinates As PointCollection Implements IMeshSectionViewModel.TextureCoordinates
            Get
                ' Coordinates follow the texture: when it is hidden or not loaded, no UVs are
                ' returned.
                If Texture Is Nothing Then Return Nothing
                Return _textureCoordinates
            End Get
        End Property

        Public ReadOnly Property Texture As System.Windows.Media.Imaging.BitmapImage Implements IMeshSectionViewModel.Texture
            Get
                If Not IsVisible Then
                    Return Nothing
                ElseIf ShowTextures Then
                    Return _texture
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' A hidden section gives the faint white; a visible one without a texture gives opaque
        ''' white; a textured one gives transparent, so only the texture shows.
        ''' </summary>
        Public ReadOnly Property SolidBrush As Color Implements IMeshSectionViewModel.SolidBrush
            Get
                If Not IsVisible Then
                    Return _hiddenColor
                ElseIf Texture Is Nothing Then
                    Return Colors.White
                Else
                    Return Colors.Transparent
                End If
            End Get
        End Property

        Public Property ShowTextures As Boolean
            Get
                Return _showTextures
            End Get
            Set(value As Boolean)
                ' Texture, TextureCoordinates and SolidBrush all derive from this flag, so each is
                ' announced again.
                If value <> _showTextures Then
                    _showTextures = value
                    OnPropertyChanged(NameOf(ShowTextures))
                    OnPropertyChanged(NameOf(Texture))
                    OnPropertyChanged(NameOf(TextureCoordinates))
                    OnPropertyChanged(NameOf(SolidBrush))
                End If
            End Set
        End Property

        Public Property ShowNullMaterials As Boolean
            Get
                Return _showNullMaterials
            End Get
            Set(value As Boolean)
                If value <> _showNullMaterials Then
                    _showNullMaterials = value

                    OnPropertyChanged(NameOf(ShowNullMaterials))
                    OnPropertyChanged(NameOf(Positions))
                    OnPropertyChanged(NameOf(TriangleIndices))
                End If
            End Set
        End Property

        Public Property ShowAlphaChannel As Boolean
            Get
                Return _showAlphaChannel
            End Get
            Set(value As Boolean)
                If value <> _showAlphaChannel Then
                    _showAlphaChannel = value
                    ' Before InitTextures has run there is no factory; the flag is still stored
                    ' and takes effect once the factory exists.
                    If _textureFactory IsNot Nothing Then
                        _texture = _textureFactory.Invoke()
                        OnPropertyChanged(NameOf(Texture))
                    End If
                    OnPropertyChanged(NameOf(ShowAlphaChannel))
                End If
            End Set
        End Property

        Public Property ShowNormals As Boolean
            Get
                Return _showNormals
            End Get
            Set(value As Boolean)
                If value <> _showNormals Then
                    _showNormals = value
                    ' Turning the flag off makes the factory return Nothing, which clears Normals.
                    If _normalsFactory IsNot Nothing Then
                        _normals = _normalsFactory.Invoke()
                        OnPropertyChanged(NameOf(Normals))
                    End If
                    OnPropertyChanged(NameOf(ShowNormals))
                End If
            End Set
        End Property

        Public Property UVIndex As Integer
            Get
                Return _uvIndex
            End Get
            Set(value As Integer)
                If value <> _uvIndex Then
                    _uvIndex = value
                    ' Rebuilds the coordinates from the chosen UV channel. The value is not
                    ' range-checked here, so GetUVs receives whatever index is set.
                    If _textureCoordinatesFactory IsNot Nothing Then
                        _textureCoordinates = _textureCoordinatesFactory.Invoke()
                        OnPropertyChanged(NameOf(TextureCoordinates))
                    End If
                    OnPropertyChanged(NameOf(UVIndex))
                End If
            End Set
        End Property

        Public ReadOnly Property IsNullMaterial As Boolean
            Get
                Return _isNullMaterial
            End Get
        End Property

        ''' <summary>
        ''' The LINQ projection and ToArray run on a thread-pool task. The WPF collections are
        ''' created after the Await, which resumes on the calling context, so calling from the UI
        ''' thread makes the collections belong to it.
        ''' </summary>
        Public Async Function InitVertices(center As Point3D, scale As Single) As System.Threading.Tasks.Task
            Dim positionArray As IEnumerable(Of Point3D) = Nothing
            Dim indexArray As IEnumerable(Of Integer) = Nothing
            Await System.Threading.Tasks.Task.Run(Sub()
                                                      positionArray = (From x In _meshSection.Positions Select GeometryHelper.CreatePos(x, center, scale)).ToArray()
                                                      indexArray = _meshSection.TriangleIndices.ToArray()
                                                      ' Only stored here; it is invoked after the Await,
                                                      ' so the Vector3DCollection is made on the resumed
                                                      ' context.
                                                      _normalsFactory = Function() If(_showNormals AndAlso _meshSection.Normals IsNot Nothing, New Vector3DCollection((From x In _meshSection.Normals Select GeometryHelper.CreateNormal(x)).ToArray()), Nothing)
                                                  End Sub)

            _positions = New Point3DCollection(positionArray)
            _triangleIndices = New Int32Collection(indexArray)
            _normals = _normalsFactory.Invoke()

            OnPropertyChanged(NameOf(Positions))
            OnPropertyChanged(NameOf(TriangleIndices))
            OnPropertyChanged(NameOf(Normals))
        End Function

        ''' <summary>
        ''' UV mapping setup and the raw bytes of the first resolvable mip are fetched on a worker
        ''' task; the bitmap itself is built after the Await by the chosen factory.
        ''' </summary>
        Public Async Function InitTextures() As System.Threading.Tasks.Task
            Dim mipmap As IMipmapAdapter = Nothing
            Dim bytes As Byte() = Nothing
            Await System.Threading.Tasks.Task.Run(Sub()
                                                      _textureCoordinatesFactory = Function() New PointCollection((From x In _meshSection.GetUVs(_uvIndex) Select New Point(x.U, x.V)).ToArray())
                                                      If _diffuseTexture.Texture IsNot Nothing Then
                                                          ' mipmap and bytes stay Nothing when the material
                                                          ' has no texture or no mip resolves, which selects
                                                          ' the placeholder branch below.
                                                          mipmap = _diffuseTexture.Texture.GetFirstResolvedMip(_externalStorageResolver)
                                                          If mipmap IsNot Nothing Then
                                                              bytes = mipmap.GetImageData(_externalStorageResolver, False).Data
                                                          End If
                                                      End If
                                                  End Sub)

            _textureCoordinates = _textureCoordinatesFactory.Invoke()
            ' No image data. In Development mode, a missing reference or a texture reference that
            ' resolves to nothing (None) shows the error texture, and an import shows the import
            ' texture. Everything else gets the default texture.
            If bytes Is Nothing Then
                If (_meshSection.MaterialReference Is Nothing OrElse _diffuseTexture.ReferenceType = ReferenceType.None) AndAlso Utils.Workspace.Mode = Utils.Mode.Development Then
                    _textureFactory = Function() New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Ressources/ErrorTexture.png"))
                ElseIf _diffuseTexture.ReferenceType = ReferenceType.Import AndAlso Utils.Workspace.Mode = Utils.Mode.Development Then
                    _textureFactory = Function() New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Ressources/ImportTexture.png"))
                Else
                    _textureFactory = Function() New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Ressources/DefaultTexture.png"))
                End If
            Else
                ' The closure captures mipmap and bytes, so later alpha toggles decode the same
                ' data again without reading storage.
                _textureFactory = Function() Utils.TextureConverter.GetBitmap(mipmap.SizeX, mipmap.SizeY, mipmap.LastMipSizeX, mipmap.LastMipSizeY, mipmap.SubMipIndex, _diffuseTexture.Texture.PixelFormat, _diffuseTexture.Texture.EncodingProfile, bytes, False, _showAlphaChannel)
            End If
            _texture = _textureFactory.Invoke()

            ' Asks the WPF CommandManager to re-query CanExecute on bound commands now that the
            ' texture has been set.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()

            OnPropertyChanged(NameOf(Texture))
            OnPropertyChanged(NameOf(TextureCoordinates))
            OnPropertyChanged(NameOf(SolidBrush))
        End Function

    End Class

End Namespace
