' Represents an object's identity as a text id: the group path, optionally followed by "\\" and a
' numeric suffix. ObjectIdentifier parses and formats these ids and derives file names from them.
' It also tests whether a package could be external storage for the object, by comparing
' lower-case root group and object names. GlobalObjectIdentifier adds the package file path and
' the lower-case package name.
Imports UPK.Utils.ExternalStorages.Packages

Namespace Adapters
  Public Class GlobalObjectIdentifier
    Inherits ObjectIdentifier
    Implements IGlobalObjectIdentifier

    Private ReadOnly _packageFilePath As String
    Private ReadOnly _packageLowerCaseName As String

    Public Sub New(packageFilePath As String, packageNameLowerCase As String, rootGroupName As String,
                   groupPath As String, objectName As String, suffix As Integer?, forcedExport As Boolean)
      MyBase.New(rootGroupName, groupPath, objectName, suffix, forcedExport)
      _packageFilePath = packageFilePath
      _packageLowerCaseName = packageNameLowerCase
    End Sub

    Public ReadOnly Property PackageFilePath As String Implements IGlobalObjectIdentifier.PackageFilePath
      Get
        Return _packageFilePath
      End Get
    End Property

    Public ReadOnly Property PackageLowerCaseName As String Implements IGlobalObjectIdentifier.PackageLowerCaseName
      Get
        Return _packageLowerCaseName
      End Get
    End Property
  End Class

  Public Class ObjectIdentifier
    Implements IObjectIdentifier

    ''' <summary>
    ''' The group separator is one backslash and the suffix separator is two, so "A\B\\3" splits
    ''' into group path "A\B" and suffix 3.
    ''' </summary>
    Private Shared _groupSeparator As String = "\"
    Private Shared _suffixSeparator As String = "\\"
    Private ReadOnly _groupPath As String
    Private ReadOnly _objectName As String
    Private ReadOnly _objectLowerCaseName As String
    Private ReadOnly _rootGroupName As String
    Private ReadOnly _rootGroupLowerCaseName As String
    Private ReadOnly _forcedExport As Boolean
    ''' <summary>
    ''' Rebuilt by SetId whenever Remap changes the suffix.
    ''' </summary>
    Private _id As String
    Private _suffix As Integer?

    Public Sub New(rootGroupName As String, groupPath As String, objectName As String, suffix As Integer?,
                   forcedExport As Boolean)
      _objectName = objectName
      _groupPath = groupPath
      _objectLowerCaseName = objectName.ToLower()
      _rootGroupName = rootGroupName
      _rootGroupLowerCaseName = rootGroupName.ToLower()
      _suffix = suffix
      _forcedExport = forcedExport
      SetId(groupPath, _suffix)
    End Sub

    Public ReadOnly Property Id As String Implements IObjectIdentifier.Id
      Get
        Return _id
      End Get
    End Property

    Public ReadOnly Property ObjectName As String Implements IObjectIdentifier.ObjectName
      Get
        Return _objectName
      End Get
    End Property

    Public ReadOnly Property RootGroupName As String Implements IObjectIdentifier.RootGroupName
      Get
        Return _rootGroupName
      End Get
    End Property

    Public ReadOnly Property CanHavePackageExternalStorage As Boolean Implements IObjectIdentifier.CanHavePackageExternalStorage
      Get
        Return _forcedExport
      End Get
    End Property

    Public ReadOnly Property ObjectLowerCaseName As String Implements IObjectIdentifier.ObjectLowerCaseName
      Get
        Return _objectLowerCaseName
      End Get
    End Property

    ''' <summary>
    ''' Backslashes in the id become dots, so id "A\B\\3" with extension ".dds" gives "A.B..3.dds";
    ''' GetObjectId reverses this.
    ''' </summary>
    Public Function GetFileName(suffix As String, extension As String) As String Implements IObjectIdentifier.GetFileName
      Return $"{_id.Replace("\"c, "."c)}{suffix}{extension}"
    End Function

    Public Function GetFileName(extension As String) As String Implements IObjectIdentifier.GetFileName
      Return $"{_id.Replace("\"c, "."c)}{extension}"
    End Function

    ''' <summary>
    ''' Dots become backslashes, so "A.B..3.dds" gives "A\B\\3"; a name that itself contains dots
    ''' comes back with backslashes there.
    ''' </summary>
    Public Shared Function GetObjectId(ddsFileInfo As System.IO.FileInfo) As String
      Return System.IO.Path.GetFileNameWithoutExtension(ddsFileInfo.FullName).Replace("."c, "\"c)
    End Function

    ''' <summary>
    ''' Requires a forced export, a package name ending with this root group name, and equal
    ''' lower-case object names. Only the end of the package name is compared, so "mypack" matches
    ''' root group "pack".
    ''' </summary>
    Public Function GetIsExternalStorageCandidate(objectId As IGlobalObjectIdentifier) _
      As Boolean Implements IObjectIdentifier.GetIsExternalStorageCandidate
      If Not _forcedExport Then Return False
      If Not objectId.PackageLowerCaseName.EndsWith(_rootGroupLowerCaseName) Then Return False
      Return objectId.ObjectLowerCaseName = _objectLowerCaseName
    End Function

    ''' <summary>
    ''' With checkTexture True, the package must also hold at least one source texture under this
    ''' object's lower-case name.
    ''' </summary>
    Public Function GetIsExternalStorageMatch(package As IPackageAdapter, checkTexture As Boolean) _
      As Boolean Implements IObjectIdentifier.GetIsExternalStorageMatch
      Dim result As Boolean = False
      If package.PackageNameWithoutExtensionLowerCase.EndsWith(_rootGroupLowerCaseName) Then
        result = (Not checkTexture) OrElse (package.GetSourceTextures(_objectLowerCaseName).Any())
      End If
      Return result
    End Function

    Public Function GetIsExternalStorageMatch(package As IExternalPackage, checkTexture As Boolean) _
      As Boolean Implements IObjectIdentifier.GetIsExternalStorageMatch
      Dim result As Boolean = False
      If package.PackageLowerCaseName.EndsWith(_rootGroupLowerCaseName) Then
        result = (Not checkTexture) OrElse (package.GetSourceTextures(_objectLowerCaseName).Any())
      End If
      Return result
    End Function

    ''' <summary>
    ''' Parses the form SetId writes. A suffix part that is not an integer throws, and text after a
    ''' second "\\" is ignored. The root group is the first segment and the object name is the last,
    ''' so "A\B\C" gives root "A" and name "C". With no separator, all three are the whole string.
    ''' </summary>
    Public Shared Function FromString(value As String, forcedExport As Boolean) As IObjectIdentifier
      Dim suffix As Integer? = Nothing
      Dim groupName As String = value
      If value.Contains(_suffixSeparator) Then
        Dim parts As String() = value.Split(_suffixSeparator, StringSplitOptions.None)
        groupName = parts(0)
        Dim result As Integer = 0
        If Integer.TryParse(parts(1), result) Then
          suffix = result
        Else
          Throw New InvalidOperationException($"{value} is not a valid texture filename")
        End If
      End If

      Dim objectName As String = groupName
      Dim rootGroupName As String = groupName
      If objectName.Contains(_groupSeparator) Then
        Dim parts As String() = groupName.Split(_groupSeparator, StringSplitOptions.None)
        objectName = parts.Last()
        rootGroupName = parts.First()
      End If
      Return New ObjectIdentifier(rootGroupName, groupName, objectName, suffix, forcedExport)
    End Function

    Public Overrides Function ToString() As String
      Return _id
    End Function

    Public Function GetProxyId() As String Implements IObjectIdentifier.GetProxyId
      ' For example, root "A" and object "C" give "A\\...\C".
      Return $"{_rootGroupName}\\...\{_objectName}"
    End Function

    Public Sub Remap(suffix As Integer) Implements IObjectIdentifier.Remap
      _suffix = suffix
      SetId(_groupPath, _suffix)
    End Sub

    ''' <summary>
    ''' Returns the id up to and including its last backslash, so "A\B\C" gives "A\B\". An id with
    ''' no backslash, or with one only at the first position, gives an empty string.
    ''' </summary>
    Public Function GetFullPath() As String Implements IObjectIdentifier.GetFullPath
      Dim result As String
      Dim index As Integer = _id.LastIndexOf("\")
      If index > 0 Then
        result = _id.Substring(0, index + 1)
      Else
        result = String.Empty
      End If
      Return result
    End Function

    ''' <summary>
    ''' With no suffix, the id is just the group path.
    ''' </summary>
    Private Sub SetId(groupPath As String, suffix As Integer?)
      If suffix.HasValue Then
        _id = $"{_groupPath}{_suffixSeparator}{suffix.Value}"
      Else
        _id = groupPath
      End If
    End Sub
  End Class
End Namespace
