' Builds one bundle of format sub-profiles for a single package version, keyed by file version,
' licensee version and platform, and keeps a lazily filled static catalogue of such bundles. The
' constructor derives a PackageProfileId, hands that same Id to every sub-profile, and then picks
' an OodleVersion from the Id's GameId and the platform. GetAll fills a shared dictionary on its
' first call and returns that same dictionary on every later call. GetAllUnique builds on GetAll
' and keeps one representative per group of profiles whose sub-profiles all compare equal through
' AreEqual. GetRecompressionMethod replaces an LZX flag with the flag chosen at construction.
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles.Meshes

Namespace PackageProfiles
    ''' <summary>
    ''' Instances are immutable once built, because every field is ReadOnly and set only in the
    ''' constructor. Two profiles can therefore be compared and shared safely from the static
    ''' caches.
    ''' </summary>
    Public Class PackageProfile
        Implements IPackageProfile

        ''' <summary>
        ''' The lzxRecompression argument is not used while building sub-profiles. It is only stored
        ''' and later returned by GetRecompressionMethod when that method is given
        ''' CompressionFlag.LZX.
        ''' </summary>
        Public Sub New(fileVersion As UShort, licenseeVersion As UShort, platform As Platforms, lzxRecompression As CompressionFlag)
            ' _Id has to be assigned first, because every following line reads it back through the
            ' Id property. If this line moved lower, the sub-profiles would be built from an unset
            ' Id.
            _Id = New PackageProfileId(fileVersion, licenseeVersion, platform)
            ' Every sub-profile is built from the same Id, so all of them describe one consistent
            ' combination of file version, licensee version and platform.
            _Summary = New PackageSummaryProfile(Id)
            _FCompressedChunkDefinition = New FCompressedChunkDefinitionProfile(Id)
            _FCompressedChunkHeader = New FCompressedChunkHeaderProfile(Id)
            _FCompressedChunkBlock = New FCompressedChunkBlockProfile(Id)
            _FNameEntry = New FNameEntryProfile(Id)
            _Object = New ObjectProfile(Id)
            _Texture2D = New Texture2DProfile(Id)
            _FTexture2DMipMap = New FTexture2DMipMapProfile(Id)
            _FByteBulkData = New FByteBulkDataProfile(Id)
            _FObjectImport = New FObjectImportProfile(Id)
            _FObjectExport = New FObjectExportProfile(Id)
            _UNameIndex = New UNameIndexProfile(Id)
            _TBulkArray = New TBulkArrayProfile(Id)
            _Mesh = New MeshProfile(Id)
            _Material = New MaterialProfile(Id)
            _MaterialInstanceConstant = New MaterialInstanceConstantProfile(Id)
            _TextureEncoding = New TextureEncodingProfile(Id)
            ' The stored value is the one GetRecompressionMethod returns in place of LZX. AreEqual
            ' does not compare it.
            _lzxRecompression = lzxRecompression

            ' The GameId comes from the Id, so it depends on the file version and licensee
            ' version. The platform argument only matters inside the branches that test for
            ' Switch.
            Select Case Id.GameId
                ' Both GameId values in this case get 4 whatever the platform is. Their Switch and
                ' non-Switch builds share one value.
                Case GameId.XCom2WarOfTheChosen_V845_L120,
                     GameId.Injustice2_V732_L157
                    _OodleVersion = 4
                ' This is the only branch whose non-Switch value is the literal 5 rather than an
                ' OodleVersion enum member. For example, a Switch build with this GameId gets 4
                ' and a PC build gets 5.
                Case GameId.MortalKombat11_v769L157
                    If platform = Platforms.Switch Then
                        _OodleVersion = 4
                    Else
                        _OodleVersion = 5
                    End If
                ' For this GameId, a Switch build gets 4 and any other platform falls back to
                ' OodleVersion.Kraken.
                Case GameId.Borderlands2_V832_L46
                    If platform = Platforms.Switch Then
                        _OodleVersion = 4
                    Else
                        _OodleVersion = Compressions.OodleVersion.Kraken
                    End If
                ' This is the only branch that uses OodleVersion.Selkie, and only for Switch.
                ' Other platforms with these two GameIds get Kraken.
                Case GameId.Borderlands_V595_L58,
                     GameId.BorderlandsTheHandSomeCollection_V884_L46
                    If platform = Platforms.Switch Then
                        _OodleVersion = Compressions.OodleVersion.Selkie
                    Else
                        _OodleVersion = Compressions.OodleVersion.Kraken
                    End If
                ' The platform split here is the same as in the branch just above.
                Case GameId.XCom2_V846_L108
                    If platform = Platforms.Switch Then
                        _OodleVersion = 4
                    Else
                        _OodleVersion = Compressions.OodleVersion.Kraken
                    End If
                ' Any GameId not listed above, including every profile GetAll creates whose GameId
                ' has no case here, gets Kraken regardless of platform.
                Case Else
                    _OodleVersion = Compressions.OodleVersion.Kraken
            End Select
        End Sub

        ''' <summary>
        ''' This exposes a shared flag that starts as False and cannot change, because its backing
        ''' field is Shared ReadOnly with a constant initializer.
        ''' </summary>
        Public Shared ReadOnly Property SupportedUntestedProfiles As Boolean
            Get
                Return _SupportedUntestedProfiles
            End Get
        End Property

        ''' <summary>
        ''' This holds the flag that replaces LZX on recompression. All profiles from
        ''' CreatePackageProfile store CompressionFlag.LZO here.
        ''' </summary>
        Private ReadOnly _lzxRecompression As CompressionFlag

        Public ReadOnly Property Id As PackageProfileId Implements IPackageProfile.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Summary As IPackageSummaryProfile Implements IPackageProfile.Summary
            Get
                Return _Summary
            End Get
        End Property

        Public ReadOnly Property [Object] As IObjectProfile Implements IPackageProfile.[Object]
            Get
                Return _Object
            End Get
        End Property

        Public ReadOnly Property Texture2D As ITexture2DProfile Implements IPackageProfile.Texture2D
            Get
                Return _Texture2D
            End Get
        End Property

        Public ReadOnly Property FTexture2DMipMap As IFTexture2DMipMapProfile Implements IPackageProfile.FTexture2DMipMap
            Get
                Return _FTexture2DMipMap
            End Get
        End Property

        Public ReadOnly Property FByteBulkData As IFByteBulkDataProfile Implements IPackageProfile.FByteBulkData
            Get
                Return _FByteBulkData
            End Get
        End Property

        Public ReadOnly Property FObjectImport As IFObjectImportProfile Implements IPackageProfile.FObjectImport
            Get
                Return _FObjectImport
            End Get
        End Property

        Public ReadOnly Property FNameEntry As IFNameEntryProfile Implements IPackageProfile.FNameEntry
            Get
                Return _FNameEntry
            End Get
        End Property

        Public ReadOnly Property FObjectExport As IFObjectExportProfile Implements IPackageProfile.FObjectExport
            Get
                Return _FObjectExport
            End Get
        End Property

        Public ReadOnly Property FCompressedChunkDefinition As IFCompressedChunkDefinitionProfile Implements IPackageProfile.FCompressedChunkDefinition
            Get
                Return _FCompressedChunkDefinition
            End Get
        End Property

        Public ReadOnly Property FCompressedChunkHeader As IFCompressedChunkHeaderProfile Implements IPackageProfile.FCompressedChunkHeader
            Get
                Return _FCompressedChunkHeader
            End Get
        End Property

        Public ReadOnly Property FCompressedChunkBlock As IFCompressedChunkBlockProfile Implements IPackageProfile.FCompressedChunkBlock
            Get
                Return _FCompressedChunkBlock
            End Get
        End Property

        Public ReadOnly Property UNameIndex As IUNameIndexProfile Implements IPackageProfile.UNameIndex
            Get
                Return _UNameIndex
            End Get
        End Property

        Public ReadOnly Property TBulkArray As ITBulkArrayProfile Implements IPackageProfile.TBulkArray
            Get
                Return _TBulkArray
            End Get
        End Property

        Public ReadOnly Property Mesh As IMeshProfile Implements IPackageProfile.Mesh
            Get
                Return _Mesh
            End Get
        End Property

        Public ReadOnly Property Material As IMaterialProfile Implements IPackageProfile.Material
            Get
                Return _Material
            End Get
        End Property

        Public ReadOnly Property MaterialInstanceConstant As IMaterialInstanceConstantProfile Implements IPackageProfile.MaterialInstanceConstant
            Get
                Return _MaterialInstanceConstant
            End Get
        End Property

        Public ReadOnly Property TextureEncoding As ITextureEncodingProfile Implements IPackageProfile.TextureEncoding
            Get
                Return _TextureEncoding
            End Get
        End Property

        ''' <summary>
        ''' The value is fixed by the constructor's Select Case. It is either a plain integer
        ''' literal or an OodleVersion enum member converted to Integer.
        ''' </summary>
        Public ReadOnly Property OodleVersion As Integer Implements IPackageProfile.OodleVersion
            Get
                Return _OodleVersion
            End Get
        End Property

        ''' <summary>
        ''' Two profiles count as equal when every sub-profile reports equality and the
        ''' texture-encoding fields and OodleVersion match. The Id is not compared, so packages with
        ''' different version numbers can still be equal. GetAllUnique relies on this to collapse
        ''' them.
        ''' </summary>
        Public Function AreEqual(other As IPackageProfile) As Boolean Implements IPackageProfile.AreEqual
            ' A Nothing argument is treated as unequal instead of throwing. That lets callers
            ' compare against an empty slot without a separate guard.
            If other Is Nothing Then Return False
            ' The checks run in a fixed order and return on the first mismatch. Later, more
            ' expensive sub-profile comparisons are skipped once one differs.
            If Not Summary.AreEqual(other.Summary) Then Return False
            If Not [Object].AreEqual(other.[Object]) Then Return False
            If Not Texture2D.AreEqual(other.Texture2D) Then Return False
            If Not FTexture2DMipMap.AreEqual(other.FTexture2DMipMap) Then Return False
            If Not FByteBulkData.AreEqual(other.FByteBulkData) Then Return False
            If Not FObjectImport.AreEqual(other.FObjectImport) Then Return False
            If Not FNameEntry.AreEqual(other.FNameEntry) Then Return False
            If Not FObjectExport.AreEqual(other.FObjectExport) Then Return False
            If Not FCompressedChunkDefinition.AreEqual(other.FCompressedChunkDefinition) Then Return False
            If Not FCompressedChunkHeader.AreEqual(other.FCompressedChunkHeader) Then Return False
            If Not FCompressedChunkBlock.AreEqual(other.FCompressedChunkBlock) Then Return False
            If Not UNameIndex.AreEqual(other.UNameIndex) Then Return False
            If Not TBulkArray.AreEqual(other.TBulkArray) Then Return False
            If Not Mesh.AreEqual(other.Mesh) Then Return False
            If Not Material.AreEqual(other.Material) Then Return False
            If Not MaterialInstanceConstant.AreEqual(other.MaterialInstanceConstant) Then Return False
            ' TextureEncoding is compared through its Platform and three PS3 flag properties
            ' instead of an AreEqual call. Two encodings that differ only in some other property
            ' therefore still count as equal here.
            If TextureEncoding.Platform <> other.TextureEncoding.Platform OrElse
               TextureEncoding.IsPS3_G8_Endcoded <> other.TextureEncoding.IsPS3_G8_Endcoded OrElse
               TextureEncoding.IsPS3_A8R8G8B8_Endcoded <> other.TextureEncoding.IsPS3_A8R8G8B8_Endcoded OrElse
               TextureEncoding.IsPS3_V8U8_Endcoded <> other.TextureEncoding.IsPS3_V8U8_Endcoded Then Return False
            ' OodleVersion is part of equality. Profiles with identical layouts but different
            ' OodleVersion values stay distinct in GetAllUnique.
            If OodleVersion <> other.OodleVersion Then Return False
            Return True
        End Function

        ''' <summary>
        ''' This is the backing field for SupportedUntestedProfiles. It is fixed at False for the
        ''' life of the process.
        ''' </summary>
        Private Shared ReadOnly _SupportedUntestedProfiles As Boolean = False

        ''' <summary>
        ''' This is the cache behind GetAll, keyed by Id.ToString(). It is empty until the first
        ''' GetAll call fills it.
        ''' </summary>
        Private Shared ReadOnly _all As Dictionary(Of String, IPackageProfile) = New Dictionary(Of String, IPackageProfile)
        ''' <summary>
        ''' This is the cache behind GetAllUnique. It is filled from GetAll on its first use and
        ''' then returned unchanged.
        ''' </summary>
        Private Shared ReadOnly _allUniques As List(Of IPackageProfile) = New List(Of IPackageProfile)

        ''' <summary>
        ''' Every catalogue entry is built for the PC platform and stores LZO as its LZX
        ''' replacement. For example, (369, 6) yields a PC profile whose GetRecompressionMethod(LZX)
        ''' returns LZO.
        ''' </summary>
        Private Shared Function CreatePackageProfile(fileVersion As UShort, licenseeVersion As UShort) As IPackageProfile
            Return New PackageProfile(fileVersion, licenseeVersion, Platforms.PC, CompressionFlag.LZO)
        End Function

        ''' <summary>
        ''' The dictionary is filled once, using an emptiness test as the guard, so later calls
        ''' return the same instance. The return type only hides Add and Remove from callers.
        ''' </summary>
        Public Shared Function GetAll() As IReadOnlyDictionary(Of String, IPackageProfile)
            ' Emptiness is the only thing that marks the cache as built. If no profiles were
            ' added, this block would run again on the next call.
            If Not _all.Any Then
                ' The profiles are collected in a local list first and copied into _all
                ' afterwards. The list order becomes the dictionary's insertion order.
                Dim profiles = New List(Of IPackageProfile)
                ' Each pair is a file version and a licensee version. Several file versions, such
                ' as 393 and 860, appear with many different licensee versions, and each pair
                ' becomes its own profile with its own Id.
                profiles.Add(CreatePackageProfile(fileVersion:=241, licenseeVersion:=71))
                profiles.Add(CreatePackageProfile(fileVersion:=329, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=33729, licenseeVersion:=40490))
                profiles.Add(CreatePackageProfile(fileVersion:=369, licenseeVersion:=6))
                profiles.Add(CreatePackageProfile(fileVersion:=374, licenseeVersion:=16))
                profiles.Add(CreatePackageProfile(fileVersion:=375, licenseeVersion:=25))
                profiles.Add(CreatePackageProfile(fileVersion:=377, licenseeVersion:=25))
                profiles.Add(CreatePackageProfile(fileVersion:=379, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=382, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=390, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=390, licenseeVersion:=32))
                profiles.Add(CreatePackageProfile(fileVersion:=392, licenseeVersion:=23))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=23))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=27))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=36))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=37))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=38))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=39))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=40))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=41))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=42))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=43))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=44))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=45))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=46))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=52))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=53))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=54))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=55))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=56))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=57))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=58))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=59))
                profiles.Add(CreatePackageProfile(fileVersion:=393, licenseeVersion:=61))
                profiles.Add(CreatePackageProfile(fileVersion:=421, licenseeVersion:=11))
                profiles.Add(CreatePackageProfile(fileVersion:=429, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=433, licenseeVersion:=52))
                profiles.Add(CreatePackageProfile(fileVersion:=462, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=472, licenseeVersion:=46))
                profiles.Add(CreatePackageProfile(fileVersion:=490, licenseeVersion:=9))
                profiles.Add(CreatePackageProfile(fileVersion:=491, licenseeVersion:=1008))
                profiles.Add(CreatePackageProfile(fileVersion:=500, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=507, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=507, licenseeVersion:=4))
                profiles.Add(CreatePackageProfile(fileVersion:=507, licenseeVersion:=11))
                profiles.Add(CreatePackageProfile(fileVersion:=511, licenseeVersion:=145))
                profiles.Add(CreatePackageProfile(fileVersion:=511, licenseeVersion:=364))
                profiles.Add(CreatePackageProfile(fileVersion:=512, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=512, licenseeVersion:=130))
                profiles.Add(CreatePackageProfile(fileVersion:=512, licenseeVersion:=35))
                profiles.Add(CreatePackageProfile(fileVersion:=513, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=531, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=536, licenseeVersion:=43))
                profiles.Add(CreatePackageProfile(fileVersion:=539, licenseeVersion:=43))
                profiles.Add(CreatePackageProfile(fileVersion:=539, licenseeVersion:=47))
                profiles.Add(CreatePackageProfile(fileVersion:=539, licenseeVersion:=91))
                profiles.Add(CreatePackageProfile(fileVersion:=567, licenseeVersion:=39))
                profiles.Add(CreatePackageProfile(fileVersion:=568, licenseeVersion:=101))
                profiles.Add(CreatePackageProfile(fileVersion:=573, licenseeVersion:=49))
                profiles.Add(CreatePackageProfile(fileVersion:=576, licenseeVersion:=100))
                profiles.Add(CreatePackageProfile(fileVersion:=576, licenseeVersion:=21))
                profiles.Add(CreatePackageProfile(fileVersion:=576, licenseeVersion:=66))
                profiles.Add(CreatePackageProfile(fileVersion:=581, licenseeVersion:=58))
                profiles.Add(CreatePackageProfile(fileVersion:=584, licenseeVersion:=3))
                profiles.Add(CreatePackageProfile(fileVersion:=584, licenseeVersion:=57))
                profiles.Add(CreatePackageProfile(fileVersion:=584, licenseeVersion:=58))
                profiles.Add(CreatePackageProfile(fileVersion:=584, licenseeVersion:=126))
                profiles.Add(CreatePackageProfile(fileVersion:=587, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=594, licenseeVersion:=58))
                profiles.Add(CreatePackageProfile(fileVersion:=607, licenseeVersion:=43))
                profiles.Add(CreatePackageProfile(fileVersion:=607, licenseeVersion:=44))
                profiles.Add(CreatePackageProfile(fileVersion:=625, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=628, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=630, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=631, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=631, licenseeVersion:=19))
                profiles.Add(CreatePackageProfile(fileVersion:=636, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=636, licenseeVersion:=51))
                profiles.Add(CreatePackageProfile(fileVersion:=638, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=648, licenseeVersion:=3))
                profiles.Add(CreatePackageProfile(fileVersion:=673, licenseeVersion:=2))
                profiles.Add(CreatePackageProfile(fileVersion:=674, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=677, licenseeVersion:=157))
                profiles.Add(CreatePackageProfile(fileVersion:=678, licenseeVersion:=5))
                profiles.Add(CreatePackageProfile(fileVersion:=679, licenseeVersion:=2))
                profiles.Add(CreatePackageProfile(fileVersion:=684, licenseeVersion:=168))
                profiles.Add(CreatePackageProfile(fileVersion:=684, licenseeVersion:=171))
                profiles.Add(CreatePackageProfile(fileVersion:=684, licenseeVersion:=194))
                profiles.Add(CreatePackageProfile(fileVersion:=685, licenseeVersion:=205))
                profiles.Add(CreatePackageProfile(fileVersion:=690, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=709, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=721, licenseeVersion:=148))
                profiles.Add(CreatePackageProfile(fileVersion:=727, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=727, licenseeVersion:=75))
                profiles.Add(CreatePackageProfile(fileVersion:=732, licenseeVersion:=157))
                profiles.Add(CreatePackageProfile(fileVersion:=737, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=737, licenseeVersion:=22))
                profiles.Add(CreatePackageProfile(fileVersion:=740, licenseeVersion:=26))
                profiles.Add(CreatePackageProfile(fileVersion:=742, licenseeVersion:=29))
                profiles.Add(CreatePackageProfile(fileVersion:=765, licenseeVersion:=766))
                profiles.Add(CreatePackageProfile(fileVersion:=769, licenseeVersion:=157))
                profiles.Add(CreatePackageProfile(fileVersion:=787, licenseeVersion:=47))
                profiles.Add(CreatePackageProfile(fileVersion:=799, licenseeVersion:=5))
                profiles.Add(CreatePackageProfile(fileVersion:=801, licenseeVersion:=30))
                profiles.Add(CreatePackageProfile(fileVersion:=805, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=805, licenseeVersion:=101))
                profiles.Add(CreatePackageProfile(fileVersion:=807, licenseeVersion:=104))
                profiles.Add(CreatePackageProfile(fileVersion:=807, licenseeVersion:=138))
                profiles.Add(CreatePackageProfile(fileVersion:=813, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=819, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=820, licenseeVersion:=1))
                profiles.Add(CreatePackageProfile(fileVersion:=831, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=832, licenseeVersion:=21))
                profiles.Add(CreatePackageProfile(fileVersion:=832, licenseeVersion:=46))
                profiles.Add(CreatePackageProfile(fileVersion:=841, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=4))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=59))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=64))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=101))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=105))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=107))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=108))
                profiles.Add(CreatePackageProfile(fileVersion:=845, licenseeVersion:=120))
                profiles.Add(CreatePackageProfile(fileVersion:=846, licenseeVersion:=181))
                profiles.Add(CreatePackageProfile(fileVersion:=849, licenseeVersion:=77))
                profiles.Add(CreatePackageProfile(fileVersion:=849, licenseeVersion:=32795))
                profiles.Add(CreatePackageProfile(fileVersion:=852, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=853, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=854, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=854, licenseeVersion:=6))
                profiles.Add(CreatePackageProfile(fileVersion:=859, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=859, licenseeVersion:=3))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=2))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=8))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=10))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=89))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=93))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=91))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=94))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=97))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=98))
                profiles.Add(CreatePackageProfile(fileVersion:=860, licenseeVersion:=26985))
                profiles.Add(CreatePackageProfile(fileVersion:=861, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=863, licenseeVersion:=32995))
                profiles.Add(CreatePackageProfile(fileVersion:=864, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=866, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=868, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=868, licenseeVersion:=3))
                profiles.Add(CreatePackageProfile(fileVersion:=868, licenseeVersion:=9))
                profiles.Add(CreatePackageProfile(fileVersion:=868, licenseeVersion:=32))
                profiles.Add(CreatePackageProfile(fileVersion:=869, licenseeVersion:=5))
                profiles.Add(CreatePackageProfile(fileVersion:=870, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=870, licenseeVersion:=29))
                profiles.Add(CreatePackageProfile(fileVersion:=870, licenseeVersion:=1113))
                profiles.Add(CreatePackageProfile(fileVersion:=871, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=871, licenseeVersion:=1117))
                profiles.Add(CreatePackageProfile(fileVersion:=872, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=873, licenseeVersion:=1))
                profiles.Add(CreatePackageProfile(fileVersion:=887, licenseeVersion:=41))
                profiles.Add(CreatePackageProfile(fileVersion:=889, licenseeVersion:=1))
                profiles.Add(CreatePackageProfile(fileVersion:=893, licenseeVersion:=1))
                profiles.Add(CreatePackageProfile(fileVersion:=893, licenseeVersion:=5))
                profiles.Add(CreatePackageProfile(fileVersion:=893, licenseeVersion:=21))
                profiles.Add(CreatePackageProfile(fileVersion:=895, licenseeVersion:=0))
                profiles.Add(CreatePackageProfile(fileVersion:=895, licenseeVersion:=46))
                ' This entry comes after higher file versions, so insertion order is not sorted.
                ' The order matters for GetAllUnique, which keeps the first of each group of equal
                ' profiles.
                profiles.Add(CreatePackageProfile(fileVersion:=884, licenseeVersion:=0))
                ' Each profile is keyed by its Id string. Dictionary.Add throws if two listed
                ' pairs ever produce the same Id string, so every pair in the list must map to a
                ' distinct key.
                For Each profile In profiles
                    ' The key is the same string ToString returns. Callers can look a profile up
                    ' by that text.
                    _all.Add(profile.Id.ToString(), profile)
                Next
            End If

            ' The same dictionary instance is returned on every call. After the first call, the
            ' version list above is not rebuilt.
            Return _all
        End Function

        ''' <summary>
        ''' Because this returns the Id string, a profile prints exactly as its key in the GetAll
        ''' dictionary.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Id.ToString()
        End Function

        ''' <summary>
        ''' This keeps the first profile of each group that AreEqual judges identical, and drops the
        ''' rest. For example, if (379, 0) and (382, 0) have all-equal sub-profiles and
        ''' OodleVersion, only (379, 0) survives, because it is enumerated first. The comparison is
        ''' pairwise, so cost grows with the square of the catalogue size.
        ''' </summary>
        Public Shared Function GetAllUnique() As IEnumerable(Of IPackageProfile)
            ' As with GetAll, emptiness is the only marker that the unique list has been built. A
            ' filled list is returned as is.
            If Not _allUniques.Any Then
                ' The values are copied to an array, so the loop walks a fixed snapshot of GetAll
                ' in dictionary enumeration order.
                Dim allProfiles = GetAll.Values.ToArray
                For i = 0 To allProfiles.Length - 1
                    Dim profile = allProfiles(i)
                    ' Each candidate is compared against every representative kept so far.
                    ' AreEqual ignores the Id, so profiles with different version numbers can
                    ' merge here.
                    If Not _allUniques.Any(Function(x) x.AreEqual(profile)) Then
                        _allUniques.Add(profile)
                    End If
                Next
            End If

            ' The same List instance is returned on every call, typed as IEnumerable so callers
            ' only enumerate it.
            Return _allUniques
        End Function

        ''' <summary>
        ''' This appends the profile to the given list only when no existing entry is equal by
        ''' AreEqual. It uses the same rule GetAllUnique applies inline.
        ''' </summary>
        Private Shared Sub AddIfMissing(profiles As List(Of IPackageProfile), profile As IPackageProfile)
            If Not profiles.Any(Function(x) x.AreEqual(profile)) Then
                profiles.Add(profile)
            End If
        End Sub

        ''' <summary>
        ''' All fields below are assigned only in the constructor and are exposed one-to-one through
        ''' the matching interface properties.
        ''' </summary>
        Private ReadOnly _Id As PackageProfileId
        Private ReadOnly _Summary As IPackageSummaryProfile
        Private ReadOnly _Object As IObjectProfile
        Private ReadOnly _Texture2D As ITexture2DProfile
        Private ReadOnly _FTexture2DMipMap As IFTexture2DMipMapProfile
        Private ReadOnly _FByteBulkData As IFByteBulkDataProfile
        Private ReadOnly _FObjectImport As IFObjectImportProfile
        Private ReadOnly _FNameEntry As IFNameEntryProfile
        Private ReadOnly _FObjectExport As IFObjectExportProfile
        Private ReadOnly _FCompressedChunkDefinition As IFCompressedChunkDefinitionProfile
        Private ReadOnly _FCompressedChunkHeader As IFCompressedChunkHeaderProfile
        Private ReadOnly _FCompressedChunkBlock As IFCompressedChunkBlockProfile
        Private ReadOnly _UNameIndex As IUNameIndexProfile
        Private ReadOnly _TBulkArray As ITBulkArrayProfile
        Private ReadOnly _Mesh As IMeshProfile
        Private ReadOnly _Material As IMaterialProfile
        Private ReadOnly _MaterialInstanceConstant As IMaterialInstanceConstantProfile
        ''' <summary>
        ''' The texture-encoding sub-profile is compared field by field in AreEqual, not through its
        ''' own equality method.
        ''' </summary>
        Private ReadOnly _TextureEncoding As ITextureEncodingProfile

        ''' <summary>
        ''' This holds the value chosen by the constructor's Select Case on GameId and platform.
        ''' AreEqual compares it.
        ''' </summary>
        Private ReadOnly _OodleVersion As Integer

        ''' <summary>
        ''' An LZX input is mapped to the flag given at construction, and every other flag passes
        ''' through unchanged. For example, a GetAll profile maps LZX to LZO and returns LZO for
        ''' LZO.
        ''' </summary>
        Public Function GetRecompressionMethod(compressionFlag As CompressionFlag) As CompressionFlag Implements IPackageProfile.GetRecompressionMethod
            Return If(compressionFlag = CompressionFlag.LZX, _lzxRecompression, compressionFlag)
        End Function
    End Class
End Namespace
