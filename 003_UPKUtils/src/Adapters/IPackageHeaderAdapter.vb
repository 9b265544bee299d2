' Header-level package interface: profile, file location, name variants, the name table, and the
' import and export lists. It also resolves a reference to a display string or to a class name.
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace Adapters
    Public Interface IPackageHeaderAdapter
        ReadOnly Property Profile As IPackageProfile
        ReadOnly Property FileInfo As System.IO.FileInfo
        ReadOnly Property RelativePathFileName As String
        ReadOnly Property RelativePathFileNameLowerCase As String
        ReadOnly Property PackageNameWithoutExtension As String
        ReadOnly Property PackageNameWithoutExtensionLowerCase As String
        ReadOnly Property PackageFolder As IPackageFolder
        ReadOnly Property Names As INameArrayAdapter
        ReadOnly Property ObjectImports As IEnumerable(Of IObjectImportAdapter)
        ReadOnly Property ObjectExports As IEnumerable(Of IObjectExportAdapter)
        ReadOnly Property PackagePatchFileName As String
        Function GetObjectReferenceString(ref As Integer) As String
        Function GetClassname(reference As UObjectReference) As String
    End Interface

    ''' <summary>
    ''' Classifies an object reference; with no explicit values, None is 0, Export is 1 and Import
    ''' is 2.
    ''' </summary>
    Public Enum ReferenceType
        None
        [Export]
        [Import]
    End Enum
End Namespace
