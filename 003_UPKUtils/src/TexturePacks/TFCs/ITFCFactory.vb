' Registers a set of TFC mips under an id, given the output folder, package folder and profile,
' and returns a TFCRegisterResult.
Imports System.IO
Imports UPK.Utils.GameProfiles

Namespace TexturePacks.TFCs
Public Interface ITFCFactory

    Function RegisterMips(id As String,
                          tfcDDSMips As IEnumerable(Of ITFCDDSFileMip),
                          outputDir As DirectoryInfo,
                          packageFolder As IPackageFolder,
                          profile As PackageProfiles.IPackageProfile) As TFCRegisterResult

End Interface
End Namespace
