' Declares the Oodle version in use and which compression method replaces a given one on
' recompression.
Imports UPK.Utils.Compressions

Namespace PackageProfiles
    Public Interface ICompressionProfile

#Region "Properties"
        ReadOnly Property OodleVersion As Integer
#End Region

#Region "Methods"
        Function GetRecompressionMethod(compressionFlag As CompressionFlag) As CompressionFlag
#End Region

    End Interface
End Namespace
