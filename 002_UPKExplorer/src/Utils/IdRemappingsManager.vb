' Builds and loads texture ID remapping tables for a game profile. GetIdRemappingsFile resolves
' the expected file with GetRemappingFileInfo and parses it as XML only when it exists.
' CreateMapping starts with an empty entry for every package. It then walks the repository's
' textures that have more than one definition and gives every definition except the most used one
' a numeric suffix. Each instance of a renamed definition is recorded against its package through
' RegisterInstance. The result is one PackageRemapping per package, with entries sorted by object
' id and packages sorted by path.
Imports UPK.Explorer.Repositories
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.GameProfiles.IdRemappings

Namespace Utils

    Public Class IdRemappingsManager

        Public Shared Function GetIdRemappingsFile(gameProfileFileInfo As System.IO.FileInfo) As IGameRemapping
            ' Returns Nothing both for a null profile and for a missing file, so callers cannot
            ' tell those cases apart.
            Dim idRemappingsFile = GetRemappingFileInfo(gameProfileFileInfo)
            If idRemappingsFile IsNot Nothing AndAlso idRemappingsFile.Exists Then
                Return GameRemapping.FromXmlFile(idRemappingsFile.FullName)
            End If

            Return Nothing
        End Function

        Public Shared Function CreateMapping(repository As ITextureRepository, packages As IEnumerable(Of IPackageAdapter)) As IGameRemapping
            Dim packageRemappingStubs = New Dictionary(Of String, IEnumerable(Of ObjectRemapping))()
            For Each package In packages
                ' Every package is seeded here, so packages with no conflicts still appear in the
                ' result. Dictionary.Add throws if two packages share the same lower-cased
                ' relative path.
                packageRemappingStubs.Add(package.RelativePathFileNameLowerCase, Nothing)
            Next
            ' The filtered textures are captured in an array before any definition is remapped.
            For Each identifiedTexture In repository.IdentifiedTextures.Where(Function(x) x.Definitions.Count > 1).ToArray()
                ' Sorting by instance count leaves the most used definition at index 0. For
                ' example, counts 5, 3 and 1 give suffixes none, 1 and 2, which keeps the number
                ' of rewritten instances as small as possible.
                Dim texDefinitions = identifiedTexture.Definitions.OrderByDescending(Function(x) x.Instances.Count).ToArray()
                For idSuffix = 1 To texDefinitions.Count - 1
                    For Each instance In texDefinitions(idSuffix).Instances
                        RegisterInstance(packageRemappingStubs, instance, idSuffix)
                    Next
                    texDefinitions(idSuffix).RemapId(idSuffix)
                Next
            Next
            Dim packageRemappings = New List(Of PackageRemapping)()
            For Each stub In packageRemappingStubs
                ' Packages with no registered instances keep Nothing instead of an empty list.
                Dim remappings As IEnumerable(Of ObjectRemapping) = Nothing
                If stub.Value IsNot Nothing Then
                    remappings = stub.Value.OrderBy(Function(x) x.Id).ToArray()
                End If
                Dim remappingsToAdd = PackageRemapping.Create(stub.Key, remappings)
                packageRemappings.Add(remappingsToAdd)
            Next
            Return GameRemapping.Create(packageRemappings.OrderBy(Function(x) x.Path).ToArray())
        End Function

        ''' <summary>
        ''' For profile C:\p\Game.xml this yields C:\p\IdRemappings\Game plus the suffix constant.
        ''' For a texture pack the IdRemappings subfolder is skipped and the file sits next to the
        ''' profile.
        ''' </summary>
        Public Shared Function GetRemappingFileInfo(gameProfileFileInfo As System.IO.FileInfo, Optional isTexturePack As Boolean = False) As System.IO.FileInfo
            If gameProfileFileInfo Is Nothing Then
                Return Nothing
            End If
            Dim fileNameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(gameProfileFileInfo.Name)
            Dim rootFolderName = gameProfileFileInfo.Directory.FullName
            If Not isTexturePack Then
                rootFolderName = System.IO.Path.Combine($"{rootFolderName}\IdRemappings")
            End If
            Dim fileName = System.IO.Path.Combine(rootFolderName, $"{fileNameWithoutExtension}{UConstants.IdRemappingsFileSuffix}")
            Return New System.IO.FileInfo(fileName)
        End Function

        ''' <summary>
        ''' The package key must already have been seeded by CreateMapping, or the indexer throws
        ''' KeyNotFoundException. Each call builds a new array with one more element.
        ''' </summary>
        Private Shared Sub RegisterInstance(packageRemappingStubs As Dictionary(Of String, IEnumerable(Of ObjectRemapping)), instance As IReadOnlyTextureInstance, idSuffix As Integer)
            Dim packageFile = instance.Package.RelativePathFileNameLowerCase
            Dim remapping = ObjectRemapping.Create(instance.Id, idSuffix)
            If packageRemappingStubs(packageFile) Is Nothing Then
                packageRemappingStubs(packageFile) = {remapping}
            Else
                packageRemappingStubs(packageFile) = packageRemappingStubs(packageFile).Append(remapping).ToArray()
            End If
        End Sub

    End Class

End Namespace
