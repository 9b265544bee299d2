' Wraps one export record and works out its name, class name, group path and global identifier on
' first use, caching each. The group path is built by walking parent exports through the shared
' package header. The identifier combines that path with the package file and name, the root group
' and an optional suffix from the package remapping. Rename and Delete clear the cached path and
' identifier so they are rebuilt from the new name. Offset and name edits are written back through
' the wrapped record.
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.Packages

Namespace Adapters
  Public Class ObjectExportAdapter
    Implements IObjectExportAdapter

    Private ReadOnly _package As IPackageHeaderAdapter
    Private ReadOnly _adapterFactory As IAdapterFactory
    Private ReadOnly _value As FObjectExport
    ''' <summary>
    ''' May be Nothing; the identifier then has no suffix.
    ''' </summary>
    Private ReadOnly _packageIdRemapping As GameProfiles.IdRemappings.IPackageRemapping

    Private _id As IGlobalObjectIdentifier
    ''' <summary>
    ''' Only DecrementIndex changes this after construction.
    ''' </summary>
    Private _index As Integer
    Private _group As IObjectReferenceAdapter
    Private _objectName As INameAdapter
    Private _groupPath As String
    Private _isClassNameResolved As Boolean
    Private _className As String

    Public Sub New(package As IPackageHeaderAdapter, adapterFactory As IAdapterFactory, value As FObjectExport, packageIdRemapping As GameProfiles.IdRemappings.IPackageRemapping, index As Integer)
      If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
      If adapterFactory Is Nothing Then Throw New ArgumentNullException(NameOf(adapterFactory))

      _package = package
      _adapterFactory = adapterFactory
      _value = value
      _index = index
      _packageIdRemapping = packageIdRemapping
    End Sub

    ''' <summary>
    ''' Computed once and cached. The suffix comes from the first remapping entry whose Id equals
    ''' this export's GroupPath; for example, an entry with Id "Pack\Tex" and Suffix 2 gives suffix
    ''' 2. With no match the suffix stays Nothing. Reading this also resolves GroupPath, ObjectName
    ''' and the root group name.
    ''' </summary>
    Public ReadOnly Property ObjectId As IGlobalObjectIdentifier Implements IObjectExportAdapter.ObjectId
      Get
        If _id Is Nothing Then
          Dim suffix As Integer? = Nothing
          If _packageIdRemapping IsNot Nothing Then
            Dim objectRemapping As IObjectRemapping = _packageIdRemapping.Objects _
                                                                         .FirstOrDefault(Function(x) x.Id = GroupPath)
            If objectRemapping IsNot Nothing Then suffix = objectRemapping.Suffix
          End If
          _id = New GlobalObjectIdentifier(_package.FileInfo.FullName,
                                           _package.PackageNameWithoutExtensionLowerCase,
                                           GetRootGroupName(), GroupPath,
                                           ObjectName.ToString(), suffix, _value.ForcedExport)
        End If
        Return _id
      End Get
    End Property

    Public ReadOnly Property Group As IObjectReferenceAdapter Implements IObjectExportAdapter.Group
      Get
        If _group Is Nothing Then _group = _adapterFactory.CreateObjectReferenceAdapter(_value.Group)
        Return _group
      End Get
    End Property

    Public ReadOnly Property ObjectName As INameAdapter Implements IObjectExportAdapter.ObjectName
      Get
        If _objectName Is Nothing Then _objectName = _adapterFactory.CreateNameAdapter(_value.ObjectName)
        Return _objectName
      End Get
    End Property

    ''' <summary>
    ''' Joins the parent's path, a backslash and this name, so parent "Pack" and name "Tex" give
    ''' "Pack\Tex". A null group, or a group index past the export list, falls back to the bare
    ''' name. Import groups throw. Each parent's path comes from that parent's own cached GroupPath.
    ''' </summary>
    Public ReadOnly Property GroupPath As String Implements IObjectExportAdapter.GroupPath
      Get
        If _groupPath Is Nothing Then
          If Group.IsNull Then
            _groupPath = ObjectName.ToString()
          Else
            If Group.ReferenceType = ReferenceType.Import Then
              Throw New NotSupportedException(
                $"Object export does not support group reference type {ReferenceType.Import}")
            End If

            If Group.Index <= _package.ObjectExports.Count - 1 Then
              ' Group.Index is used directly as a position in the package's export list.
              _groupPath = $"{_package.ObjectExports(Group.Index).GroupPath}\{ObjectName}"
            Else
              _groupPath = ObjectName.ToString()
            End If
          End If

        End If

        Return _groupPath
      End Get
    End Property

    Public ReadOnly Property SerializedData As UDataBlockRange Implements IObjectExportAdapter.SerializedData
      Get
        Return _value.SerializedData
      End Get
    End Property

    ''' <summary>
    ''' A null class reference gives the literal "Class". The result is cached, so later changes to
    ''' ClassRef are not seen.
    ''' </summary>
    Public ReadOnly Property ClassName As String Implements IObjectExportAdapter.ClassName
      Get
        If Not _isClassNameResolved Then
          Dim objectReference As IObjectReferenceAdapter = _adapterFactory.CreateObjectReferenceAdapter(_value.ClassRef)
          If objectReference.IsNull Then
            _className = "Class"
          Else
            _className = objectReference.ReferenceName
          End If
          _isClassNameResolved = True
        End If

        Return _className
      End Get
    End Property

    Public ReadOnly Property ForcedExport As Boolean Implements IObjectExportAdapter.ForcedExport
      Get
        Return _value.ForcedExport
      End Get
    End Property

    Public ReadOnly Property Description As String Implements IObjectExportAdapter.Description
      Get
        Return $"{ObjectId} ({ClassName})"
      End Get
    End Property

    Public ReadOnly Property Index As Integer Implements IObjectExportAdapter.Index
      Get
        Return _index
      End Get
    End Property

    Public ReadOnly Property Value As FObjectExport Implements IObjectExportAdapter.Value
      Get
        Return _value
      End Get
    End Property

    Public Sub Shift(increment As Long, minOffset As Long) Implements IObjectExportAdapter.Shift
      _value.Shift(increment, minOffset)
    End Sub

    Public Sub UpdateAndSaveName(package As IPackageAdapter) Implements IObjectExportAdapter.UpdateAndSaveName
      _value.UpdateAndSaveName(package, ObjectName.NameIndex)
    End Sub

    Public Sub UpdateAndSaveSerializedDataOffset(package As IPackageAdapter, Optional increment As Long = 0, Optional minOffset As Long? = Nothing) Implements IObjectExportAdapter.UpdateAndSaveSerializedDataOffset
      _value.UpdateAndSaveOffset(package, increment, minOffset)
    End Sub

    Public Sub DecrementIndex() Implements IObjectExportAdapter.DecrementIndex
      _index -= 1
    End Sub

    ''' <summary>
    ''' Clears the cached id and path before updating the name, so the next read rebuilds both.
    ''' Exports below this one keep their own cached paths.
    ''' </summary>
    Public Sub Rename(nameIndex As UNameIndex) Implements IObjectExportAdapter.Rename
      _id = Nothing
      _groupPath = Nothing
      ObjectName.Update(nameIndex)
    End Sub

    Public Sub Delete(package As IPackageAdapter) Implements IObjectExportAdapter.Delete
      _id = Nothing
      _groupPath = Nothing
      ' Needs a None entry in the package names. The name is set to None before the record is
      ' nulled for the package's profile.
      Dim nameIndex As Core.UNameIndex = package.Names.GetUNameIndex(UConstants.None)
      ObjectName.Update(nameIndex)
      _value.SetNull(package.Profile)
    End Sub

    Public Overrides Function ToString() As String
      Return $"Name: {ObjectName}, Class: {ClassName}, Serial: {_value.SerializedData}, Group {Group}"
    End Function

    ''' <summary>
    ''' Same parent walk as GroupPath, but takes the parent identifier's RootGroupName, so
    ''' "Pack\Sub\Tex" gets "Pack".
    ''' </summary>
    Private Function GetRootGroupName() As String
      Dim result As String
      If Group.IsNull Then
        result = ObjectName.ToString()
      Else
        If Group.ReferenceType = ReferenceType.Import Then
          Throw New NotSupportedException(
            $"Object export does not support group reference type {ReferenceType.Import}")
        End If

        If Group.Index <= _package.ObjectExports.Count - 1 Then
          result = _package.ObjectExports(Group.Index).ObjectId.RootGroupName
        Else
          result = ObjectName.ToString()
        End If
      End If

      Return result
    End Function
  End Class

End Namespace
