' Scans one UE3 package file and reports how far it can be parsed, as a PackageScanResult with a
' status and a short message. The returning ScanPackage first identifies the package and its game
' profile, then reads the header and builds a PackageAdapter, then, for object scan types, passes
' the work to GetObjects to enumerate one object kind and to LoadObjects to force each object to
' parse and count the supported ones. Identification, header reading, enumeration and loading each
' catch exceptions and turn them into a result with a status for that stage, and a
' NotSupportedException always maps to NotSupported. The other ScanPackage overload reads every
' texture and feeds the package to Stats, showing any error in a message box instead of returning
' it.
Imports System.IO
Imports System.Windows
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Utils
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.Packages
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Materials

Public Class DebugPackages
    ''' <summary>
    ''' Carries the result of GetObjects: when enumeration throws, Result holds the error and Values
    ''' stays Nothing; otherwise Result is Nothing and Values holds the enumerated objects.
    ''' </summary>
    Private Class GetObjectResult(Of TObjectAdapter)
        Property Values As IEnumerable(Of TObjectAdapter)
        Property Result As PackageScanResult
    End Class

    ''' <summary>
    ''' Failures of known kinds come back as results, not exceptions; only an unknown scanType
    ''' throws. Each stage returns early on error, so later stages may assume the earlier ones
    ''' succeeded.
    ''' </summary>
    Public Shared Function ScanPackage(rootDirectory As DirectoryInfo, upkFile As FileInfo, scanType As ScanPackageType, platform As Platforms) As PackageScanResult
        ' Only the Catch blocks below set this, so a non-Nothing value means identification failed
        ' and the scan must stop.
        Dim preliminaryValidationErrorResult As PackageScanResult = Nothing
        ' Declared outside the Try so the NotSupportedException handler can still report it; it
        ' stays Nothing when ReadPackageId itself threw.
        Dim packageId As PackageId = Nothing

        Dim packageFolder As IPackageFolder = Nothing
        Dim game As IGame = Nothing
        Try
            packageId = UPKPackage.ReadPackageId(upkFile)

            ' The game lookup takes whether the workspace runs in Development mode as an argument.
            Dim debugFlag As Boolean = Workspace.Mode = Mode.Development
            ' Only the first matching game is used; when none matches, game and packageFolder stay
            ' Nothing and the scan continues with them as Nothing.
            game = Utils.GameProfiles.GetGames(upkFile, upkFile.Directory, False, debugFlag).FirstOrDefault()
            If game IsNot Nothing Then
                packageFolder = game.CreateDefaultPackageFolder()
                If game.IsExcludedFile(upkFile) Then
                    ' Exclusion is raised as an exception so that it lands in the
                    ' ExcludedFileException handler below and is reported as Ignored.
                    Throw New ExcludedFileException(UPK.Utils.UConstants.ExcludedFileMessage)
                End If
            End If
        Catch ex As ExcludedFileException
            preliminaryValidationErrorResult = New PackageScanResult(upkFile, rootDirectory, Nothing, Nothing, Nothing, ParsingStatus.Ignored, ex.Message)
        Catch ex As InvalidPackageSignatureException
            preliminaryValidationErrorResult = New PackageScanResult(upkFile, rootDirectory, Nothing, Nothing, Nothing, ParsingStatus.Ignored, $"Not a UE3 package file: {ex.Message}")
        Catch ex As NotSupportedException
            ' The null-conditional access is needed because packageId is Nothing if the
            ' NotSupportedException came from ReadPackageId.
            preliminaryValidationErrorResult = New PackageScanResult(upkFile, rootDirectory, packageId, packageId?.CompressionFlag, packageId?.IsFullyCompressed, ParsingStatus.NotSupported, $"{ex.Message}")
        Catch ex As Exception
            preliminaryValidationErrorResult = New PackageScanResult(upkFile, rootDirectory, Nothing, Nothing, Nothing, ParsingStatus.ApplicationError, $"Unexpected error while trying to identify package: {ex.Message}")
        End Try

        If preliminaryValidationErrorResult IsNot Nothing Then
            Return preliminaryValidationErrorResult
        End If

        ' packageFolder may be Nothing here if no game profile matched.
        Dim package = UPKPackage.GetPackage(upkFile, packageFolder)
        Dim adapter As IPackageAdapter = Nothing
        Dim validationErrorResult As PackageScanResult = Nothing
        Try
            ' The header must be read before the adapter is built, because the adapter's name,
            ' import and export tables come from it.
            package.ReadHeader(platform, CompressionFlag.LZX)
            adapter = New PackageAdapter(package, Utils.GameProfiles.ObjectDescriptors, game)
        Catch ex As NotSupportedException
            ' From here on, results carry the package's own compression fields, which are
            ' available once the package object exists.
            validationErrorResult = New PackageScanResult(upkFile, rootDirectory, packageId, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.NotSupported, $"{ex.Message}")
        Catch ex As Exception
            validationErrorResult = New PackageScanResult(upkFile, rootDirectory, packageId, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.PackageHeaderParsingError, $"{ex.Message}")
        End Try

        If validationErrorResult IsNot Nothing Then
            Return validationErrorResult
        End If

        ' A Tables scan stops after the header and reports only the table sizes, without loading
        ' any object.
        If scanType = ScanPackageType.Tables Then
            ' A Tables scan returns OK without loading any object. These counts are read outside
            ' any Try, so a failure here escapes to the caller.
            Return New PackageScanResult(upkFile, rootDirectory, packageId, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.OK, $"{adapter.Names.Names.Count()} names, {adapter.ObjectImports.Count()} imports, {adapter.ObjectExports.Count()} exports")
        ElseIf scanType = ScanPackageType.Textures Then
            ' Every object scan type follows the same two steps: GetObjects enumerates the
            ' objects, and a non-Nothing Result stops the scan. LoadObjects then forces each
            ' object to parse and counts the supported ones.
            Dim getValueResult = GetObjects(rootDirectory, upkFile, adapter, package, packageId, Function(x) x.GetTextures(), ParsingStatus.TextureParsingError)
            If getValueResult.Result IsNot Nothing Then
                Return getValueResult.Result
            End If
            ' A texture counts as supported only if its storage type is in the supported set and
            ' its pixel format is neither Undefined nor NotSupported. Loading all mipmaps makes a
            ' parse failure surface inside LoadObjects' Try.
            Return LoadObjects(rootDirectory, upkFile, adapter, package, packageId, getValueResult.Values,
                Sub(x)
                    ' Must initialize mipmaps to check whether or not parsing throws an exception
                    x.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, True)
                End Sub,
                Function(x) StorageTypes.SupportedStorageType.Contains(x.StorageType) AndAlso
                    Not x.PixelFormat = UPixelFormat.Undefined AndAlso
                    Not x.PixelFormat = UPixelFormat.NotSupported,
                ParsingStatus.TextureParsingError,
                Function(s, t) GetScanResultMessage(s, t, "texture", "s")
            )
        ElseIf scanType = ScanPackageType.Materials Then
            Dim getValueResult = GetObjects(rootDirectory, upkFile, adapter, package, packageId, Function(x) x.GetMaterials(), ParsingStatus.MaterialParsingError)
            If getValueResult.Result IsNot Nothing Then
                Return getValueResult.Result
            End If
            Return LoadObjects(rootDirectory, upkFile, adapter, package, packageId, getValueResult.Values,
                Sub(x)
                    ' The return values are discarded. The calls only force parsing and reference
                    ' validation, so that errors are reported as MaterialParsingError. A material
                    ' counts as supported if it has any object reference or texture reference.
                    x.GetObjectReferenceMap()
                    x.GetUniqueTextureReferences()
                    x.ValidateReferences()
                End Sub,
                Function(x) x.GetObjectReferenceMap().Count() > 0 OrElse x.GetUniqueTextureReferences().Count() > 0,
                ParsingStatus.MaterialParsingError,
                Function(s, t) GetMaterialScanResultMessage(s, t, "material")
            )
        ElseIf scanType = ScanPackageType.MaterialInstanceConstants Then
            Dim getValueResult = GetObjects(rootDirectory, upkFile, adapter, package, packageId, Function(x) x.GetMaterialInstanceConstants(), ParsingStatus.MaterialInstanceConstantParsingError)
            If getValueResult.Result IsNot Nothing Then
                Return getValueResult.Result
            End If
            ' A material instance constant counts as supported if it has texture references or
            ' name adapters, or if its ExtraDataSize is zero.
            Return LoadObjects(rootDirectory, upkFile, adapter, package, packageId, getValueResult.Values,
                Sub(x)
                    x.GetUniqueTextureReferences()
                    x.GetNameAdapters()
                    x.ValidateReferences()
                End Sub,
                Function(x) x.GetUniqueTextureReferences().Count() > 0 OrElse x.GetNameAdapters().Count() > 0 OrElse x.ExtraDataSize = 0,
                ParsingStatus.MaterialInstanceConstantParsingError,
                Function(s, t) GetMaterialScanResultMessage(s, t, "material instance constant")
            )
        ElseIf scanType = ScanPackageType.StaticMeshes Then
            Dim getValueResult = GetObjects(rootDirectory, upkFile, adapter, package, packageId, Function(x) x.GetStaticMeshes(), ParsingStatus.StaticMeshParsingError)
            If getValueResult.Result IsNot Nothing Then
                Return getValueResult.Result
            End If
            Return LoadObjects(rootDirectory, upkFile, adapter, package, packageId, getValueResult.Values,
                Sub(x)
                    ' Both mesh kinds are loaded by reading their LODs, and a mesh counts as
                    ' supported when it has at least one LOD.
                    x.GetLODs()
                End Sub,
                Function(x) x.GetLODs().Count() > 0,
                ParsingStatus.StaticMeshParsingError,
                Function(s, t) GetScanResultMessage(s, t, "static mesh", "es")
            )
        ElseIf scanType = ScanPackageType.SkeletalMeshes Then
            Dim getValueResult = GetObjects(rootDirectory, upkFile, adapter, package, packageId, Function(x) x.GetSkeletalMeshes(), ParsingStatus.SkeletalMeshParsingError)
            If getValueResult.Result IsNot Nothing Then
                Return getValueResult.Result
            End If
            Return LoadObjects(rootDirectory, upkFile, adapter, package, packageId, getValueResult.Values,
                Sub(x)
                    x.GetLODs()
                End Sub,
                Function(x) x.GetLODs().Count() > 0,
                ParsingStatus.SkeletalMeshParsingError,
                Function(s, t) GetScanResultMessage(s, t, "skeletal mesh", "es")
            )
        Else
            ' Reached only for a ScanPackageType value that none of the branches above handles.
            Throw New InvalidOperationException($"unknown package scan type {scanType}")
        End If
    End Function

    ''' <summary>
    ''' Runs the caller's enumeration inside a Try. A NotSupportedException becomes NotSupported,
    ''' and any other exception becomes the caller-supplied parsingError status.
    ''' </summary>
    Private Shared Function GetObjects(Of TObjectAdapter)(
            rootDirectory As DirectoryInfo,
            upkFile As FileInfo,
            adapter As IPackageAdapter,
            package As UPKPackage,
            signature As PackageId,
            getValues As Func(Of IPackageAdapter, IEnumerable(Of TObjectAdapter)),
            parsingError As ParsingStatus
        ) As GetObjectResult(Of TObjectAdapter)
        Dim values As IEnumerable(Of TObjectAdapter) = Nothing
        Dim errorResult As PackageScanResult = Nothing
        Try
            values = getValues(adapter)
        Catch ex As NotSupportedException
            errorResult = New PackageScanResult(upkFile, rootDirectory, signature, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.NotSupported, $"{ex.Message}")
        Catch ex As Exception
            errorResult = New PackageScanResult(upkFile, rootDirectory, signature, package.CompressionFlag, package.IsFullyCompressed, parsingError, $"{ex.Message}")
        End Try
        Return New GetObjectResult(Of TObjectAdapter)() With {.Values = values, .Result = errorResult}
    End Function

    ''' <summary>
    ''' Loads every object first and counts only afterwards, so a parse error in any object fails
    ''' the whole package with no partial counts. For example, 10 objects of which 7 pass
    ''' isSupported, with no exception, give an OK result whose message is getMessage(7, 10).
    ''' </summary>
    Private Shared Function LoadObjects(Of TObjectAdapter As IObjectAdapter)(
            rootDirectory As DirectoryInfo,
            upkFile As FileInfo,
            adapter As IPackageAdapter,
            package As UPKPackage,
            signature As PackageId,
            values As IEnumerable(Of TObjectAdapter),
            loadValue As Action(Of TObjectAdapter),
            isSupported As Func(Of TObjectAdapter, Boolean),
            parsingError As ParsingStatus,
            getMessage As Func(Of Integer, Integer, String)
        ) As PackageScanResult
        Dim supportedValueCount As Integer = 0
        Dim totalValueCount As Integer = 0

        Dim errorResult As PackageScanResult = Nothing
        Try
            ' The values sequence is walked here and twice more by the Count calls below.
            For Each value In values
                loadValue(value)
            Next

            ' Counting stays inside the Try because the isSupported predicates call the same
            ' parsing methods and may throw.
            supportedValueCount = values.Count(isSupported)
            totalValueCount = values.Count()
        Catch ex As NotSupportedException
            errorResult = New PackageScanResult(upkFile, rootDirectory, signature, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.NotSupported, $"{ex.Message}")
        Catch ex As Exception
            errorResult = New PackageScanResult(upkFile, rootDirectory, signature, package.CompressionFlag, package.IsFullyCompressed, parsingError, $"{ex.Message}")
        End Try

        ' OK is produced only when no exception was caught during loading or counting.
        If errorResult Is Nothing Then
            errorResult = New PackageScanResult(upkFile, rootDirectory, signature, package.CompressionFlag, package.IsFullyCompressed, ParsingStatus.OK, getMessage(supportedValueCount, totalValueCount))
        End If
        Return errorResult
    End Function

    ''' <summary>
    ''' Example: supported 3 and total 5 for "static mesh" with suffix "es" gives "3/5 supported
    ''' static mesh(es)"; a total of 0 gives "No static mesh" whatever the supported count is.
    ''' </summary>
    Private Shared Function GetScanResultMessage(supportedValueCount As Integer, totalValueCount As Integer, objectName As String, pluralSuffix As String) As String
        If totalValueCount = 0 Then
            Return $"No {objectName}"
        Else
            Return $"{supportedValueCount}/{totalValueCount} supported {objectName}({pluralSuffix})"
        End If
    End Function

    ''' <summary>
    ''' Here every object is reported as valid, and the unsupported ones are listed as lacking
    ''' references. Example: total 5, supported 3 gives "5 valid material(s), including 2 without
    ''' any names/object references".
    ''' </summary>
    Private Shared Function GetMaterialScanResultMessage(supportedValueCount As Integer, totalValueCount As Integer, objectName As String) As String
        If totalValueCount = 0 Then
            Return $"No {objectName}"
        Else
            Dim message = $"{totalValueCount} valid {objectName}(s)"
            Dim invalidValueCount = totalValueCount - supportedValueCount
            If invalidValueCount > 0 Then
                message &= $", including {invalidValueCount} without any names/object references"
            End If
            Return message
        End If
    End Function

    ''' <summary>
    ''' Takes the package folder and platform from the caller and the game from
    ''' packageFolder.GameComponent.Game. Any exception is shown to the user and not rethrown, so
    ''' the caller cannot tell whether the scan succeeded.
    ''' </summary>
    Public Shared Sub ScanPackage(fileInfo As FileInfo, stats As Stats, packageFolder As IPackageFolder, externalStorageResolver As IExternalStorageResolver, platform As Platforms)
        Try
            Dim package = UPKPackage.GetPackage(fileInfo, packageFolder)
            Dim adapter As IPackageAdapter = Nothing
            package.ReadHeader(platform, CompressionFlag.LZX)
            adapter = New PackageAdapter(package, Utils.GameProfiles.ObjectDescriptors, packageFolder.GameComponent.Game)

            If adapter.GetTextures().Any() AndAlso package.IsCompressed Then
            End If

            ' GetTextures is called again on each pass and indexed by position. Each texture is
            ' read from a reader placed at its export's serialized data offset, and the reader is
            ' disposed after that one read.
            For i As Integer = 0 To adapter.GetTextures().Count() - 1
                Dim texture = adapter.GetTextures()(i)
                Using reader = package.CreateDataReader(texture.ExportObject.SerializedData.Offset)
                    texture.Read(reader, package.Profile)
                End Using
            Next

            ' stats is optional; when it is Nothing, the textures are still read but nothing is
            ' registered.
            If stats IsNot Nothing Then
                stats.RegisterPackage(adapter, externalStorageResolver)
            End If
        Catch ex As Exception
            ' The stack trace is shown together with the message, in a modal dialog.
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
