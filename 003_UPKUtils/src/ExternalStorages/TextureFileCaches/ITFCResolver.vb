' Declares a lookup of a texture file cache by package folder, file name and offset, optionally
' throwing when none is found.
Imports UPK.Utils.GameProfiles

Namespace ExternalStorages.TextureFileCaches
    Public Interface ITFCResolver
#Region "Methods"
        Function GetTFC(packageFolder As IPackageFolder, fileName As String, offset As Long, throwIfNotFound As Boolean) As ITFC
#End Region

    End Interface
End Namespace
