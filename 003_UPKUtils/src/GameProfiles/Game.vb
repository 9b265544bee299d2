' Holds a game profile that YAXLib reads from and writes to XML. The profile carries package
' version numbers, behaviour flags, excluded files and the package folders of the base game and
' its DLCs. After a profile is built in code or deserialized, Initialize must run. It merges every
' base and DLC folder into one array and derives the sorted, distinct custom TFC start indices
' from them. It also links each component and folder back to the owning game. Platform and LZX
' recompression are kept as strings for the XML and are parsed lazily into enums on first read.
' ToXmlFile writes the profile that Initialize named as the export target, which is not always the
' instance it is called on.
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles.IdRemappings
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GameProfiles
    ''' <summary>
    ''' Only fields marked YAXSerializableField reach the XML. Fields marked YAXDontSerialize hold
    ''' runtime state that Initialize, FromXmlFile or LoadIdRemappings fill in. Display name, TFC
    ''' mapping name and base package folders come from GameComponent.
    ''' </summary>
    <YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
    <YAXSerializeAs("GameProfile")>
    Public Class Game
        Inherits GameComponent
        Implements IGame

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("packageFileVersion")>
        Private _packageFileVersion As UShort

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("packageLicenseeVersion")>
        Private _packageLicenseeVersion As UShort

        ''' <summary>
        ''' Missing-element errors are ignored, so this can be Nothing after deserialization. The
        ''' DLCs property and Initialize both replace Nothing with an empty array.
        ''' </summary>
        <YAXSerializableField>
        <YAXCollection(YAXCollectionSerializationTypes.Recursive, EachElementName:="DLC")>
        <YAXSerializeAs("DLCs")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _DLCs As IEnumerable(Of DLC)

        ''' <summary>
        ''' Each entry is written as its own ExcludedFile element directly under the profile, with
        ''' no wrapping element. IsExcludedFile uses the entries as case-insensitive path suffixes.
        ''' </summary>
        <YAXSerializableField>
        <YAXCollection(YAXCollectionSerializationTypes.RecursiveWithNoContainingElement, EachElementName:="ExcludedFile")>
        <YAXSerializeAs("ExcludedFiles")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _excludedFiles As New List(Of String)

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("defaultTFC")>
        Private _defaultTFC As String

        ''' <summary>
        ''' The initializer values here and below are the settings a profile has when it is built in
        ''' code and the field is not assigned.
        ''' </summary>
        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("enableCustomTFCs")>
        Private _enableCustomTFCs As Boolean = True

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("enableTFCNamePropertyCleanup")>
        Private _enableTFCNamePropertyCleanup As Boolean = True

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("hasHashCheck")>
        Private _hasHashCheck As Boolean = False

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("gameExeFilePath")>
        Private _gameExeFilePath As String

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("TOCFilePath")>
        Private _tocFilePath As String

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("enableObjectDataShift")>
        Private _enableObjectDataShift As Boolean

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("enableExpandTables")>
        Private _enableExpandTables As Boolean = True

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("updateUITextureSizeProperties")>
        Private _updateUITextureSizeProperties As Boolean = False

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("enableNewCompressedChunks")>
        Private _enableNewCompressedChunks As Boolean = True

        ''' <summary>
        ''' Kept as text so the XML stays readable. The Platform property parses it and caches the
        ''' result.
        ''' </summary>
        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("platform")>
        Private _platform As String = Utils.GameProfiles.Platforms.PC.ToString()

        ''' <summary>
        ''' Kept as text and parsed by the LZXrecompression property, which falls back to LZX rather
        ''' than to an unknown value.
        ''' </summary>
        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        <YAXSerializeAs("LZXrecompression")>
        Private _lzxRecompression As String = CompressionFlag.LZX.ToString()

        <YAXDontSerialize>
        Private _isUnknownGame As Boolean = False

        ''' <summary>
        ''' The profile that ToXmlFile serializes. It stays Nothing until Initialize runs.
        ''' </summary>
        <YAXDontSerialize>
        Private _exportToXmlProfile As IGame

        ''' <summary>
        ''' Base folders followed by each DLC's folders, in DLC order. It is built by Initialize and
        ''' is Nothing before that, so GetPackageFolders needs Initialize to have run.
        ''' </summary>
        <YAXDontSerialize>
        Private _allFolders As IEnumerable(Of IPackageFolder)

        <YAXDontSerialize>
        Private _sortedCustomTFCStartIndices As IEnumerable(Of Integer)

        <YAXDontSerialize>
        Private _idRemappings As IGameRemapping

        <YAXDontSerialize>
        Private _fileInfo As System.IO.FileInfo

        ''' <summary>
        ''' Caches the parsed _platform value. Once it is filled, later changes to _platform are not
        ''' picked up.
        ''' </summary>
        <YAXDontSerialize>
        Private _platformEnum As Platforms?

        ''' <summary>
        ''' Caches the parsed _lzxRecompression value. Once it is filled, the string is not read
        ''' again.
        ''' </summary>
        <YAXDontSerialize>
        Private _lzxRecompressionEnum As CompressionFlag?

        ''' <summary>
        ''' The file name used for exported profiles.
        ''' </summary>
        Public Shared ReadOnly Property ExportFileName As String
            Get
                Return "GameProfile.xml"
            End Get
        End Property

        Public Property PackageFileVersion As UShort Implements IGame.PackageFileVersion
            Get
                Return _packageFileVersion
            End Get
            Set(value As UShort)
                _packageFileVersion = value
            End Set
        End Property

        Public Property PackageLicenseeVersion As UShort Implements IGame.PackageLicenseeVersion
            Get
                Return _packageLicenseeVersion
            End Get
            Set(value As UShort)
                _packageLicenseeVersion = value
            End Set
        End Property

        Public ReadOnly Property DLCs As IEnumerable(Of IDLC) Implements IGame.DLCs
            Get
                ' Returns an empty array instead of Nothing, so callers such as
                ' HasDedicatedTFCFolder can enumerate without a null check.
                Return If(_DLCs Is Nothing, New IDLC() {}, CType(_DLCs, IEnumerable(Of IDLC)))
            End Get
        End Property

        Public Overrides ReadOnly Property HasDedicatedTFCFolder As Boolean
            Get
                ' True when any base folder or any folder of any DLC has a dedicated TFC folder.
                Return MyBase.HasDedicatedTFCFolder OrElse DLCs.Any(Function(x) x.HasDedicatedTFCFolder)
            End Get
        End Property

        Public Property IsUnknownGame As Boolean Implements IGame.IsUnknownGame
            Get
                Return _isUnknownGame
            End Get
            Set(value As Boolean)
                _isUnknownGame = value
            End Set
        End Property

        Public ReadOnly Property SortedCustomTFCStartIndices As IEnumerable(Of Integer) Implements IGame.SortedCustomTFCStartIndices
            Get
                ' Nothing until Initialize has computed it.
                Return _sortedCustomTFCStartIndices
            End Get
        End Property

        Public ReadOnly Property AllFolders As IEnumerable(Of IPackageFolder) Implements IGame.AllFolders
            Get
                Return _allFolders
            End Get
        End Property

        Public ReadOnly Property DefaultTFC As String Implements IGame.DefaultTFC
            Get
                Return _defaultTFC
            End Get
        End Property

        Public ReadOnly Property HasDefaultTFC As Boolean Implements IGame.HasDefaultTFC
            Get
                ' Both Nothing and an empty string count as having no default TFC.
                Return Not String.IsNullOrEmpty(_defaultTFC)
            End Get
        End Property

        Public ReadOnly Property EnableCustomTFCs As Boolean Implements IGame.EnableCustomTFCs
            Get
                Return _enableCustomTFCs
            End Get
        End Property

        Public ReadOnly Property IdRemappings As IGameRemapping Implements IGame.IdRemappings
            Get
                Return _idRemappings
            End Get
        End Property

        Public ReadOnly Property FileInfo As System.IO.FileInfo Implements IGame.FileInfo
            Get
                Return _fileInfo
            End Get
        End Property

        Public ReadOnly Property HasHashCheck As Boolean Implements IGame.HasHashCheck
            Get
                Return _hasHashCheck
            End Get
        End Property

        Public ReadOnly Property GameExeFilePath As String Implements IGame.GameExeFilePath
            Get
                Return _gameExeFilePath
            End Get
        End Property

        Public ReadOnly Property EnableObjectDataShift As Boolean Implements IGame.EnableObjectDataShift
            Get
                Return _enableObjectDataShift
            End Get
        End Property

        Public ReadOnly Property EnableExpandTables As Boolean Implements IGame.EnableExpandTables
            Get
                Return _enableExpandTables
            End Get
        End Property

        Public ReadOnly Property EnableTFCNamePropertyCleanup As Boolean Implements IGame.EnableTFCNamePropertyCleanup
            Get
                Return _enableTFCNamePropertyCleanup
            End Get
        End Property

        ''' <summary>
        ''' Parsing is case-insensitive: "pc" or "PC" both yield Platforms.PC. A null or empty
        ''' string yields PC, and text that matches no member yields Platforms.Unknown.
        ''' </summary>
        Public ReadOnly Property Platform As Platforms Implements IGame.Platform
            Get
                If Not _platformEnum.HasValue Then
                    If String.IsNullOrEmpty(_platform) Then
                        _platformEnum = Platforms.PC
                    Else
                        ' The enum members are compared by their lowercased names. First returns
                        ' the same member that the Any check matched.
                        Dim platformValues = [Enum].GetValues(GetType(Platforms)).OfType(Of Platforms)().ToArray()
                        If platformValues.Any(Function(x) x.ToString().ToLower() = _platform.ToLower()) Then
                            _platformEnum = platformValues.First(Function(x) x.ToString().ToLower() = _platform.ToLower())
                        Else
                            _platformEnum = Platforms.Unknown
                        End If
                    End If
                End If
                Return _platformEnum.Value
            End Get
        End Property

        Public ReadOnly Property TOCFilePath As String Implements IGame.TOCFilePath
            Get
                Return _tocFilePath
            End Get
        End Property

        ''' <summary>
        ''' Parsing is case-insensitive like Platform, but both the empty case and the unmatched
        ''' case yield CompressionFlag.LZX. For example, "foo" becomes LZX.
        ''' </summary>
        Public ReadOnly Property LZXrecompression As CompressionFlag Implements IGame.LZXrecompression
            Get
                If Not _lzxRecompressionEnum.HasValue Then
                    If String.IsNullOrEmpty(_lzxRecompression) Then
                        _lzxRecompressionEnum = CompressionFlag.LZX
                    Else
                        Dim compressionValues = [Enum].GetValues(GetType(CompressionFlag)).OfType(Of CompressionFlag)().ToArray()
                        If compressionValues.Any(Function(x) x.ToString().ToLower() = _lzxRecompression.ToLower()) Then
                            _lzxRecompressionEnum = compressionValues.First(Function(x) x.ToString().ToLower() = _lzxRecompression.ToLower())
                        Else
                            _lzxRecompressionEnum = CompressionFlag.LZX
                        End If
                    End If
                End If
                Return _lzxRecompressionEnum.Value
            End Get
        End Property

        Public ReadOnly Property UpdateUITextureSizeProperties As Boolean Implements IGame.UpdateUITextureSizeProperties
            Get
                Return _updateUITextureSizeProperties
            End Get
        End Property

        Public ReadOnly Property EnableNewCompressedChunks As Boolean Implements IGame.EnableNewCompressedChunks
            Get
                Return _enableNewCompressedChunks
            End Get
        End Property

        ''' <summary>
        ''' The steps must run in this order. DLCs are replaced with an empty array first, because
        ''' SelectMany over Nothing would throw. The folder union is built from the folder lists as
        ''' they are at this moment. For example, folders starting at 0, 5000, 0 and 7000 give
        ''' indices 0, 5000 and 7000.
        ''' </summary>
        Public Overloads Sub Initialize(game As IGame, exportToXmlProfile As IGame)
            If _DLCs Is Nothing Then
                _DLCs = New DLC() {}
            End If

            _allFolders = PackageFolders.Concat(_DLCs.SelectMany(Function(x) x.PackageFolders)).ToArray()
            _sortedCustomTFCStartIndices = _allFolders.Select(Function(x) x.CustomTFCStartIndex).OrderBy(Function(x) x).Distinct().ToArray()

            ' The base call links this instance and its folders to game, and marks it as a DLC
            ' only when game is a different object. Each DLC is then initialized with the same
            ' game, so its IsDLC becomes True.
            MyBase.Initialize(game)
            _DLCs.ToList().ForEach(Sub(x As DLC) x.Initialize(game))
            _exportToXmlProfile = exportToXmlProfile
        End Sub

        ''' <summary>
        ''' With one argument, the profile exports itself.
        ''' </summary>
        Public Overloads Sub Initialize(game As IGame) Implements IGame.Initialize
            Initialize(game, game)
        End Sub

        ''' <summary>
        ''' Only FromXmlFile's callers and the built-in factory attach remappings. Until this is
        ''' called, IdRemappings is Nothing.
        ''' </summary>
        Public Sub LoadIdRemappings(idRemappings As IGameRemapping) Implements IGame.LoadIdRemappings
            _idRemappings = idRemappings
        End Sub

        ''' <summary>
        ''' The new list only affects AllFolders and the sorted TFC indices after Initialize runs
        ''' again.
        ''' </summary>
        Public Sub SetDLCs(dlcs As IEnumerable(Of DLC))
            _DLCs = dlcs
        End Sub

#Region "Default profiles"
        ''' <summary>
        ''' Builds a fixed profile. The base folder starts its custom TFC indices at 0, and three
        ''' DLC folders start at 5000, 6000 and 7000. Each DLC owns one folder. The game is
        ''' initialized as its own owner and export target, then gets a new GameRemapping.
        ''' </summary>
        Public Shared Function CreateDishonoredPC() As Game
            Dim game As New Game() With {
                .TFCMappingFileName = "Dishonored",
                .PackageFileVersion = 801,
                .PackageLicenseeVersion = 30
            }

            Dim basePackageFolder As PackageFolder = Nothing
            basePackageFolder = PackageFolder.Create("DishonoredGame\CookedPCConsole", 0)

            Dim dunwallCityTrialsPackageFolder = PackageFolder.Create("DishonoredGame\DLC\PCConsole\DLC05", 5000)
            Dim dunwallCityTrialsDLC = New DLC() With {
                .DisplayName = "Dunwall City Trials",
                .TFCMappingFileName = "DLC05_DunwallCityTrials"
            }
            dunwallCityTrialsDLC.SetPackageFolders({dunwallCityTrialsPackageFolder})

            Dim theKnifeOfDunwallPackageFolder = PackageFolder.Create("DishonoredGame\DLC\PCConsole\DLC06", 6000)
            Dim theKnifeOfDunwallOfDLC = New DLC() With {
            .DisplayName = "The Knife of Dunwall",
            .TFCMappingFileName = "DLC06_TheKnifeOfDunwall"
        }
            theKnifeOfDunwallOfDLC.SetPackageFolders({theKnifeOfDunwallPackageFolder})

            Dim theBrigmoreWitchesPackageFolder = PackageFolder.Create("DishonoredGame\DLC\PCConsole\DLC07", 7000)
            Dim theBrigmoreWitchesDLC = New DLC() With {
            .DisplayName = "The Brigmore Witches",
            .TFCMappingFileName = "DLC07_TheBrigmoreWitches"
        }
            theBrigmoreWitchesDLC.SetPackageFolders({theBrigmoreWitchesPackageFolder})

            game.SetDLCs({dunwallCityTrialsDLC, theKnifeOfDunwallOfDLC, theBrigmoreWitchesDLC})
            game.SetPackageFolders({basePackageFolder})
            game.Initialize(game)
            game.LoadIdRemappings(New GameRemapping())
            Return game
        End Function

        ''' <summary>
        ''' Builds a profile for an unrecognised game from its version pair. For example, versions
        ''' 868 and 0 give the display name "Unknown game v868.0" and the mapping name
        ''' "Game_V868.0". The platform text is stored raw, so text that matches no member reads
        ''' back as Platforms.Unknown.
        ''' </summary>
        Public Shared Function CreateGenericProfile(packageFileVersion As UShort, packageLicenseeVersion As UShort,
                                                    platform As String, packageFolderPaths As IEnumerable(Of String)) As IGame
            Dim game As New Game() With {
                .DisplayName = $"Unknown game v{packageFileVersion}.{packageLicenseeVersion}",
                .TFCMappingFileName = $"Game_V{packageFileVersion}.{packageLicenseeVersion}",
                .PackageFileVersion = packageFileVersion,
                .PackageLicenseeVersion = packageLicenseeVersion,
                ._platform = platform
            }
            ' Folders get custom TFC start indices 0, 1000, 2000 and so on, in input order. Three
            ' paths therefore start at 0, 1000 and 2000.
            Dim tfcIndex = 0
            Dim packageFolders As New List(Of PackageFolder)
            For Each packageFolderPath In packageFolderPaths
                packageFolders.Add(PackageFolder.Create(packageFolderPath, tfcIndex))
                tfcIndex += 1000
            Next

            game.IsUnknownGame = True
            game.SetPackageFolders(packageFolders)
            ' No remappings are loaded here, so IdRemappings stays Nothing for generic profiles.
            game.Initialize(game)
            Return game
        End Function
#End Region

        ''' <summary>
        ''' Loads the file through XmlDocument and passes its InnerXml to the YAXLib deserializer.
        ''' The result is initialized as its own owner and export target. FileInfo is set only on
        ''' this path.
        ''' </summary>
        Public Shared Function FromXmlFile(fileInfo As System.IO.FileInfo) As Game
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.Load(fileInfo.FullName)

            Dim game As Game = DirectCast(New YAXSerializer(GetType(Game)).Deserialize(xmlDoc.InnerXml), Game)
            game.Initialize(game)
            game._fileInfo = fileInfo

            Return game
        End Function

        Public Sub ToXmlFile(fileName As String) Implements IGame.ToXmlFile
            ' Serializes the export target rather than Me. For a game built by
            ' CreateDefaultPackageFolder, this writes the source profile. Parsing the string into
            ' an XmlDocument and calling Save writes it to disk as a formatted document.
            Dim xmlString As String = New YAXSerializer(GetType(Game)).Serialize(_exportToXmlProfile)
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(xmlString)
            xmlDoc.Save(fileName)
        End Sub

        ''' <summary>
        ''' Both ends of the range are inclusive. Every folder whose range contains tfcFileIndex is
        ''' returned, so overlapping ranges give several folders. When none matches, the result is
        ''' an empty array.
        ''' </summary>
        Public Function GetPackageFolders(tfcFileIndex As Integer) As IEnumerable(Of IPackageFolder) _
            Implements IGame.GetPackageFolders
            Return _allFolders.Where(Function(x) tfcFileIndex >= x.CustomTFCStartIndex AndAlso
                                                 tfcFileIndex <= x.CustomTFCEndIndex).ToArray()
        End Function

        ''' <summary>
        ''' Creates a throwaway game that copies this profile's names, versions and feature flags,
        ''' with one folder that has an empty path and start index 0. Excluded files, default TFC,
        ''' hash check, exe and TOC paths, and DLCs are not copied, so they take their defaults.
        ''' Initialize makes the new game the folder's owner and Me its export target. Saving
        ''' through the folder therefore writes this profile.
        ''' </summary>
        Public Function CreateDefaultPackageFolder() As IPackageFolder Implements IGame.CreateDefaultPackageFolder
            Dim defaultPackageFolder = PackageFolder.Create("", 0)
            Dim newGame As New Game() With {
        .DisplayName = DisplayName,
        .TFCMappingFileName = TFCMappingFileName,
        .PackageFileVersion = _packageFileVersion,
        .PackageLicenseeVersion = _packageLicenseeVersion,
        ._enableCustomTFCs = _enableCustomTFCs,
        ._enableObjectDataShift = _enableObjectDataShift,
        ._enableExpandTables = _enableExpandTables,
        ._platform = _platform,
        ._enableTFCNamePropertyCleanup = _enableTFCNamePropertyCleanup,
        ._lzxRecompression = _lzxRecompression,
        ._updateUITextureSizeProperties = _updateUITextureSizeProperties,
        ._enableNewCompressedChunks = _enableNewCompressedChunks
    }

            newGame.SetPackageFolders({defaultPackageFolder})
            newGame.Initialize(newGame, Me)
            Return defaultPackageFolder
        End Function

#Region "Custom Properties"

        Public Function IsExcludedFile(packageFile As System.IO.FileInfo) As Boolean Implements IGame.IsExcludedFile
            ' A Nothing list excludes nothing. Otherwise the match is a case-insensitive suffix
            ' test on the full path. For example, the entry "Startup.upk" matches
            ' "C:\Game\STARTUP.UPK".
            Return _excludedFiles IsNot Nothing AndAlso _excludedFiles.Any(Function(x) packageFile.FullName.ToLower().EndsWith(x.ToLower()))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Carries only a message. Nothing in these files throws it.
    ''' </summary>
    Public Class ExcludedFileException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
