' Describes one configured package folder of a game: a root path relative to the game directory,
' optional TFC paths, a custom TFC index range and excluded subfolders. After deserialization,
' Initialize must run. It splits the stored path into RootPath and IncludeSubDirectories and
' derives CustomTFCEndIndex from the game's start indices. GetAllDirectories then resolves real
' directories under a game directory, while ContainsRelativePath compares path strings only.
Imports System.IO
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GameProfiles
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
Public Class PackageFolder
    Implements IPackageFolder


    ''' <summary>
    ''' Raw configured path, possibly ending in the recursive suffix. Initialize derives _rootPath
    ''' and _includeSubDirectories from it.
    ''' </summary>
    <YAXSerializableField()>
    <YAXAttributeForClass()>
    <YAXSerializeAs("path")>
    Private _serializedRootPath As String

    <YAXSerializableField()>
    <YAXAttributeForClass()>
    <YAXSerializeAs("TFCpath")>
    <YAXDontSerializeIfNull()>
    <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
    Private _tfcPath As String

    <YAXSerializableField()>
    <YAXAttributeForClass()>
    <YAXSerializeAs("TFCpath2")>
    <YAXDontSerializeIfNull()>
    <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
    Private _tfcPath2 As String

    <YAXSerializableField()>
    <YAXAttributeForClass()>
    <YAXSerializeAs("customTFCStartIndex")>
    Private _customTFCStartIndex As Integer

    ''' <summary>
    ''' Entries are relative to the game directory and may end with the recursive suffix to exclude
    ''' a whole subtree. They are written as repeated ExcludedFolder elements with no wrapping
    ''' element.
    ''' </summary>
    <YAXSerializableField()>
    <YAXCollection(YAXCollectionSerializationTypes.RecursiveWithNoContainingElement,
                   EachElementName:="ExcludedFolder")>
    <YAXSerializeAs("ExcludedFolders")>
    <YAXDontSerializeIfNull()>
    <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
    Private _excludedFolders As New List(Of String)


    ''' <summary>
    ''' Runtime state, not stored in XML. It is filled by Initialize, by the constructor with
    ''' arguments, or by Create.
    ''' </summary>
    <YAXDontSerialize>
    Private _gameComponent As IGameComponent
    <YAXDontSerialize>
    Private _includeSubDirectories As Boolean
    <YAXDontSerialize>
    Private _rootPath As String
    <YAXDontSerialize>
    Private _customTFCEndIndex As Integer


    Public ReadOnly Property RootPath As String Implements IPackageFolder.RootPath
        Get
            Return _rootPath
        End Get
    End Property
    Public ReadOnly Property TFCPath As String Implements IPackageFolder.TFCPath
        Get
            ' Without a dedicated TFC path, the root folder doubles as the TFC location.
            Return If(HasDedicatedTFCFolder, _tfcPath, _rootPath)
        End Get
    End Property
    Public ReadOnly Property TFCPath2 As String Implements IPackageFolder.TFCPath2
        Get
            ' Returns _tfcPath2 only when _tfcPath is also set. Otherwise it returns Nothing, even
            ' if HasDedicatedTFC2Folder is True.
            Return If(HasDedicatedTFCFolder, _tfcPath2, Nothing)
        End Get
    End Property
    Public ReadOnly Property CustomTFCStartIndex As Integer Implements IPackageFolder.CustomTFCStartIndex
        Get
            Return _customTFCStartIndex
        End Get
    End Property

    Public ReadOnly Property CustomTFCEndIndex As Integer Implements IPackageFolder.CustomTFCEndIndex
        Get
            Return _customTFCEndIndex
        End Get
    End Property
    Public ReadOnly Property GameComponent As IGameComponent Implements IPackageFolder.GameComponent
        Get
            Return _gameComponent
        End Get
    End Property


    Public ReadOnly Property HasDedicatedTFCFolder As Boolean Implements IPackageFolder.HasDedicatedTFCFolder
        Get
            Return Not String.IsNullOrEmpty(_tfcPath)
        End Get
    End Property
    Public ReadOnly Property HasDedicatedTFC2Folder As Boolean Implements IPackageFolder.HasDedicatedTFC2Folder
        Get
            Return Not String.IsNullOrEmpty(_tfcPath2)
        End Get
    End Property
    Public ReadOnly Property IncludeSubDirectories As Boolean Implements IPackageFolder.IncludeSubDirectories
        Get
            Return _includeSubDirectories
        End Get
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Sets the runtime root and recursion flag directly instead of through Initialize.
    ''' _serializedRootPath stays Nothing and _customTFCEndIndex stays 0. A Nothing excludedFolders
    ''' makes AddRange throw.
    ''' </summary>
    Public Sub New(rootPath As String, isRecursive As Boolean, excludedFolders As IEnumerable(Of String))
        _rootPath = rootPath
        _includeSubDirectories = isRecursive
        _excludedFolders.AddRange(excludedFolders)
    End Sub

    ''' <summary>
    ''' Sets _tfcPath to the root as well, so a non-empty rootPath makes HasDedicatedTFCFolder True
    ''' and TFCPath equal the root. Recursion stays off until Initialize runs.
    ''' </summary>
    Public Shared Function Create(rootPath As String, customTFCStartIndex As Integer) As PackageFolder
        Return New PackageFolder() With {
            ._serializedRootPath = rootPath,
            ._rootPath = rootPath,
            ._tfcPath = rootPath,
            ._customTFCStartIndex = customTFCStartIndex
        }
    End Function

    Sub Initialize(gameComponent As IGameComponent) Implements IPackageFolder.Initialize
        _gameComponent = gameComponent
        If _serializedRootPath.EndsWith(UConstants.ReccursivePathSuffix) Then
            _rootPath = _serializedRootPath.Substring(0, _serializedRootPath.Length - UConstants.ReccursivePathSuffix.Length)
            _includeSubDirectories = True
        Else
            _rootPath = _serializedRootPath
            _includeSubDirectories = False
        End If
        ' Example: with start indices 0, 100 and 250 and this folder starting at 100, the filter
        ' leaves 250, so the end index becomes 249. A folder starting at 250 finds none and gets
        ' Integer.MaxValue. First yields the nearest higher start only while the sequence is
        ' ascending.
        Dim customTFCs As Integer() = (From x In gameComponent.Game.SortedCustomTFCStartIndices
                                       Where x > _customTFCStartIndex).ToArray

        If customTFCs.Any = True Then
            _customTFCEndIndex = customTFCs.First - 1
        Else
            _customTFCEndIndex = Integer.MaxValue
        End If
    End Sub


    ''' <summary>
    ''' Resolves one excluded-folder entry to an absolute DirectoryInfo under the game directory and
    ''' remembers whether the entry carried the recursive suffix.
    ''' </summary>
    Private Class FolderPath
        Private ReadOnly _dir As DirectoryInfo
        Private ReadOnly _includesSubFolders As Boolean
        Public Sub New(gameDir As DirectoryInfo, relativePath As String)
            If relativePath.EndsWith(UConstants.ReccursivePathSuffix) Then
                relativePath = relativePath.Substring(0, relativePath.Length - UConstants.ReccursivePathSuffix.Length)
                _includesSubFolders = True
            End If
            Dim dirName As String = Path.Combine(gameDir.FullName, relativePath)
            _dir = New DirectoryInfo(dirName)
        End Sub

        Public ReadOnly Property Dir As DirectoryInfo
            Get
                Return _dir
            End Get
        End Property
        Public ReadOnly Property IncludesSubFolders As Boolean
            Get
                Return _includesSubFolders
            End Get
        End Property

    End Class

    Public Function GetAllDirectories(gameDir As DirectoryInfo) As IEnumerable(Of DirectoryInfo) Implements IPackageFolder.GetAllDirectories
        ' The non-recursive branch returns this root as is, without checking that it exists or
        ' applying exclusions.
        Dim rootDir As New DirectoryInfo(Path.Combine(gameDir.FullName, _rootPath))
        Dim excludedFolders As IEnumerable(Of FolderPath) = {}
        If _excludedFolders IsNot Nothing Then
            excludedFolders = (From x In _excludedFolders
                               Select New FolderPath(gameDir, x)).ToArray
        End If

        If _includeSubDirectories = True Then
            Return GetSubFolders(rootDir, excludedFolders)
        Else
            Return {rootDir}
        End If
    End Function
    Public Function ContainsRelativePath(relativePath As String) As Boolean Implements IPackageFolder.ContainsRelativePath
        ' Case-insensitive through ToLower, and exclusions are checked first. With recursion, a
        ' path matches the root itself or anything under root plus a backslash: for root CookedPC,
        ' CookedPC\Maps matches but CookedPCX does not.
        If _excludedFolders Is Nothing = False AndAlso _excludedFolders.Any(Function(x) ContainsRelativePath(x, relativePath)) Then
            Return False
        ElseIf _includeSubDirectories Then
            Return (_rootPath.ToLower = relativePath.ToLower OrElse relativePath.ToLower.StartsWith($"{_rootPath}\".ToLower))
        Else
            Return (_rootPath.ToLower = relativePath.ToLower)
        End If
    End Function

    Public Shared Function GetPackageRelativePathName(gameDir As DirectoryInfo, packageFile As FileInfo) As String
        ' Trailing separators are trimmed so the Substring skips exactly one separator: for
        ' C:\Game\ and C:\Game\CookedPC\a.upk the result is CookedPC\a.upk. The file must lie
        ' under gameDir, and a shorter path makes Substring throw.
        Dim gameDirName As String = gameDir.FullName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return packageFile.FullName.Substring(gameDirName.Length + 1, packageFile.FullName.Length - gameDirName.Length - 1)
    End Function
    Private Function ContainsRelativePath(folderPath As String, relativePath As String) As Boolean
        ' A recursive entry is matched as a prefix after dropping its final character, so any
        ' relative path starting with that text counts as excluded. Other entries must match
        ' exactly, ignoring case.
        If folderPath.EndsWith(UConstants.ReccursivePathSuffix) Then
            Return relativePath.ToLower.StartsWith($"{folderPath.Substring(0, folderPath.Length - 1)}".ToLower)
        Else
            Return (folderPath.ToLower = relativePath.ToLower)
        End If
    End Function
    ''' <summary>
    ''' Walks the tree depth-first, adding each folder before its descendants. A missing directory
    ''' yields an empty list.
    ''' </summary>
    Private Function GetSubFolders(dir As DirectoryInfo, excludedFolders As IEnumerable(Of FolderPath)) As IEnumerable(Of DirectoryInfo)
        Dim folders As New List(Of DirectoryInfo)
        If dir.Exists = True Then
            Dim excludedFolder As FolderPath = (From x In excludedFolders
                                                Where x.Dir.FullName = dir.FullName).FirstOrDefault
            If excludedFolder Is Nothing Then
                folders.Add(dir)
            End If
            ' An exclusion matches by exact, case-sensitive FullName. A non-recursive exclusion
            ' drops only this folder and still visits its children; a recursive one prunes the
            ' whole subtree.
            If excludedFolder Is Nothing OrElse excludedFolder.IncludesSubFolders = False Then
                For Each childDir As DirectoryInfo In dir.GetDirectories()
                    ' Folders named UConstants.BackupSubFolderV1 are skipped together with
                    ' everything below them.
                    If childDir.FullName.EndsWith($"\{UConstants.BackupSubFolderV1}") = False Then
                        folders.AddRange(GetSubFolders(childDir, excludedFolders))
                    End If
                Next
            End If
        End If
        Return folders
    End Function
End Class
End Namespace
