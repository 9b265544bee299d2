' Declares a loaded DDS file with its header, pixel format, DX10 header and mips, plus an import
' error message against a package texture, optionally requiring matching resolution.
Namespace Images
    Public Interface IDDSFile
        Inherits ITextureInfo

#Region "Properties"
        ReadOnly Property DDSHeader As DDSHeader
        ReadOnly Property DDSPixelFormat As DDSPixelFormat
        ReadOnly Property DDSDXT10Header As DDSDXT10Header

        ReadOnly Property Mips As IEnumerable(Of IDDSFileMip)
#End Region

#Region "Methods"
        Function GetImportErrorMessage(packageTexture As ITextureInfo, mustMatchResolution As Boolean) As String
#End Region

    End Interface
End Namespace
