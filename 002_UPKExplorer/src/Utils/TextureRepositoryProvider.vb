' Collects game packages and fills a TextureRepository from their textures, either at once or
' later on demand. With mustLoad set, RegisterPackageTextures registers each texture immediately,
' and LoadTextures resolves proxies and loads data right away. Otherwise the packages and the
' duplicate-id flag are only remembered until Load, which switches to eager mode, registers the
' saved packages and then calls LoadTextures. The TextureRepository property refuses access until
' loading has finished, and progress goes through the IBusynessService taken from the
' ServiceLocator.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Explorer.Services
Imports UPK.Explorer.Repositories

Namespace Utils
    ''' <summary>
    ''' In the implementation below, TextureRepository throws until IsLoaded is true.
    ''' </summary>
    Public Interface ITextureRepositoryProvider

        ReadOnly Property TextureRepository As ITextureRepository
        ReadOnly Property IsLoaded As Boolean
        Sub RegisterPackageTextures(ByVal package As IPackageAdapter, ByVal gameComponent As IGameComponent)
        ''' <summary>
        ''' Like RegisterPackageTextures, but it records failures in packageErrors, keyed by package
        ''' path, instead of throwing.
        ''' </summary>
        Sub TryRegisterPackageTextures(ByVal package As IPackageAdapter, ByVal gameComponent As IGameComponent, ByVal packageErrors As IDictionary(Of String, String))
        Sub LoadTextures(ByVal flagDuplicateIds As Boolean)
        ''' <summary>
        ''' Returns error messages keyed by relative package path.
        ''' </summary>
        Function Load() As IDictionary(Of String, String)

    End Interface

    ''' <summary>
    ''' Each provider owns its own TextureRepository, which is created in the constructor.
    ''' </summary>
    Public Class TextureRepositoryProvider
        Implements ITextureRepositoryProvider

        ' ========================================================================================================================
        ' Info
        ' ========================================================================================================================
        Private Class PackageInfo
            ''' <summary>
            ''' Pairs a package with its game component, so that Load can replay a registration that
            ''' was deferred while mustLoad was false.
            ''' </summary>
            Public Property Package As IPackageAdapter
            Public Property GameComponent As IGameComponent
        End Class


        ' ========================================================================================================================
        ' Attributes
        ' ========================================================================================================================
        Private ReadOnly _textureRepo As ITextureRepository
        Private ReadOnly _resolver As IExternalStorageResolver
        ''' <summary>
        ''' Base for the relative package names used as error keys; when Nothing, Load registers
        ''' packages without catching errors.
        ''' </summary>
        Private ReadOnly _gameDir As IO.DirectoryInfo
        ''' <summary>
        ''' Holds the packages deferred while _mustLoad is False; Load replays them in insertion
        ''' order.
        ''' </summary>
        Private ReadOnly _packageInfo As New List(Of PackageInfo)
        ''' <summary>
        ''' Keeps the flag from a deferred LoadTextures call until Load passes it on.
        ''' </summary>
        Private _flagDuplicateIds As Boolean
        ''' <summary>
        ''' True means register and load at once. Load sets it to True before replaying, so the
        ''' replay registers instead of deferring again.
        ''' </summary>
        Private _mustLoad As Boolean
        ''' <summary>
        ''' Set only at the end of an eager LoadTextures run.
        ''' </summary>
        Private _isLoaded As Boolean


        ' ========================================================================================================================
        ' Constructors
        ' ========================================================================================================================
        Public Sub New(ByVal resolver As IExternalStorageResolver, ByVal duplicateIdCheckMode As DuplicateIdCheckMode, ByVal mustLoad As Boolean, ByVal gameDir As IO.DirectoryInfo)
            ' The repository is created here with the given duplicate-id mode and kept in a
            ' ReadOnly field.
            _textureRepo = New TextureRepository(duplicateIdCheckMode)
            _resolver = resolver
            _mustLoad = mustLoad
            _gameDir = gameDir
        End Sub

        ' ========================================================================================================================
        ' Properties
        ' ========================================================================================================================
        Public ReadOnly Property TextureRepository As ITextureRepository Implements ITextureRepositoryProvider.TextureRepository
            Get
                ' Prevents use of a repository whose textures have not yet been registered and
                ' loaded.
                If Not _isLoaded Then Throw New InvalidOperationException("Texture repository must be loaded before use")

                Return _textureRepo
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean Implements ITextureRepositoryProvider.IsLoaded
            Get
                Return _isLoaded
            End Get
        End Property

        ' ========================================================================================================================
        ' Methods
        ' ========================================================================================================================
        Public Sub RegisterPackageTextures(ByVal package As IPackageAdapter, ByVal gameComponent As IGameComponent) Implements ITextureRepositoryProvider.RegisterPackageTextures
            ' Eager mode registers every texture of the package right away; deferred mode only
            ' records the package for Load.
            If _mustLoad Then
                For Each texture In package.GetTextures
                    _textureRepo.Register(package, texture, _resolver, gameComponent)
                Next
            Else
                _packageInfo.Add(New PackageInfo With {.Package = package, .GameComponent = gameComponent})
            End If
        End Sub


        Public Sub TryRegisterPackageTextures(ByVal package As IPackageAdapter, ByVal gameComponent As IGameComponent, ByVal packageErrors As IDictionary(Of String, String)) Implements ITextureRepositoryProvider.TryRegisterPackageTextures
            ' Any exception from registration becomes one packageErrors entry and is not rethrown,
            ' so the caller can go on with the next package.
            Try
                RegisterPackageTextures(package, gameComponent)
            Catch ex As NotSupportedException
                ' The key is the package path relative to the game folder, so the same package
                ' always maps to the same entry.
                Dim packageName = PackageFolder.GetPackageRelativePathName(_gameDir, package.FileInfo)

                ' Dictionary.Add throws on an existing key, so any older message for this package
                ' is removed first and the newest message wins.
                If packageErrors.ContainsKey(packageName) Then
                    packageErrors.Remove(packageName)
                End If

                ' NotSupportedException gets its own wording; every other exception type falls to
                ' the branch below, which adds the type name.
                packageErrors.Add(packageName, $"Package not supported: {ex.Message}")
            Catch ex As Exception
                Dim packageName = PackageFolder.GetPackageRelativePathName(_gameDir, package.FileInfo)

                ' Same replace-then-add step as above, for unexpected exceptions.
                If packageErrors.ContainsKey(packageName) Then
                    packageErrors.Remove(packageName)
                End If

                packageErrors.Add(packageName, $"Unexpected package error {ex.GetType.Name}: {ex.Message}")
            End Try
        End Sub


        Public Sub LoadTextures(ByVal flagDuplicateIds As Boolean) Implements ITextureRepositoryProvider.LoadTextures
            ' In deferred mode nothing is loaded here. The flag is stored, and Load calls back in
            ' with it after switching to eager mode.
            If _mustLoad Then
                ' Resolve proxy textures
                Dim proxies = _textureRepo.ProxyTextures.ToArray
                ' The ToArray above gives a fixed array, which the loop indexes by i.
                Dim proxyTotal = proxies.Count
                ' The step sets how often progress is reported, and it is never 0, so Mod never
                ' divides by zero. For 1000 proxies, 1000 / 400 = 2.5, CInt rounds half to even to
                ' give 2, and every second item reports. For 200 or fewer, CInt gives 0 and
                ' Math.Max raises it to 1.
                Dim proxyStep = Math.Max(1, CInt(proxyTotal / 400))

                ' Starts a progress phase sized to the proxy count.
                Busyness.SetBusyness("Resolving proxy textures...", proxyTotal)

                For i = 0 To proxyTotal - 1
                    _textureRepo.ResolveProxyTexture(proxies(i))

                    ' i + 1 turns the zero-based index into a count of processed items, so i = 0
                    ' reports 1.
                    If i Mod proxyStep = 0 Then Busyness.SetProgress(i + 1)
                    ' Cancellation is checked after each item, so the current proxy completes
                    ' before the loop exits.
                    If Busyness.IsCancelling Then Exit For
                Next i

                ' Load textures
                Dim textures = _textureRepo.AllTextures
                Dim texturesTotal = textures.Count
                ' Same stepping rule as the proxy phase, applied to all textures, including the
                ' proxies just resolved.
                Dim texturesStep = Math.Max(1, CInt(texturesTotal / 400))

                Busyness.SetBusyness("Loading textures...", texturesTotal)

                For i = 0 To texturesTotal - 1
                    ' Each texture loads through the shared resolver with the caller's
                    ' duplicate-id flag.
                    textures(i).LoadData(_resolver, flagDuplicateIds)

                    If i Mod texturesStep = 0 Then Busyness.SetProgress(i + 1)
                    If Busyness.IsCancelling Then Exit For
                Next

                ' Done
                Busyness.SetIdleness()
                ' From here on, the TextureRepository property stops throwing.
                _isLoaded = True
            Else
                ' Only remembered here; Load later passes it to the eager LoadTextures run.
                _flagDuplicateIds = flagDuplicateIds
            End If
        End Sub


        Public Function Load() As IDictionary(Of String, String) Implements ITextureRepositoryProvider.Load
            ' A new dictionary is made on each call; it stays empty when loading already happened
            ' or nothing failed.
            Dim packageErrors As New Dictionary(Of String, String)

            ' Load works only once; after _isLoaded is set, later calls return an empty dictionary
            ' without doing any work.
            If Not _isLoaded Then
                ' Switching to eager mode first makes RegisterPackageTextures register directly
                ' instead of adding to _packageInfo, which the loop below is enumerating and must
                ' not change.
                _mustLoad = True

                Dim total = _packageInfo.Count

                Busyness.SetBusyness("Loading packages...", total)

                Dim index = 0
                ' Same stepping as in LoadTextures; 1000 packages give a step of 2.
                Dim packagesStep = Math.Max(1, CInt(total / 400))

                For Each package In _packageInfo
                    ' Without a game folder, registration errors are not caught here and reach the
                    ' caller; with one, they are collected in packageErrors.
                    If _gameDir Is Nothing Then
                        RegisterPackageTextures(package.Package, package.GameComponent)
                    Else
                        TryRegisterPackageTextures(package.Package, package.GameComponent, packageErrors)
                    End If

                    ' Development mode (also reached as Debug) reports every package with its file
                    ' name; other modes report every packagesStep-th package without a name.
                    If Workspace.Mode = Mode.Development Then
                        Busyness.SetProgress(index + 1, package.Package.RelativePathFileName)
                    ElseIf index Mod packagesStep = 0 Then
                        Busyness.SetProgress(index + 1)
                    End If

                    ' Counts the packages processed so far and feeds the 1-based progress value.
                    index += 1
                    ' Cancellation stops registration, but LoadTextures below still runs for
                    ' whatever was registered.
                    If Busyness.IsCancelling Then Exit For
                Next

                ' Now runs in eager mode, so proxies are resolved, data is loaded and _isLoaded is
                ' set.
                LoadTextures(_flagDuplicateIds)
            End If

            Return packageErrors
        End Function


        ' ========================================================================================================================
        ' Helper Properties
        ' ========================================================================================================================
        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' Looked up from the ServiceLocator on every access rather than stored in a field.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)
            End Get
        End Property
    End Class
End Namespace
