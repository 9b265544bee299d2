' Declares a DDS mip carrying its raw image bytes and their size.
Namespace Images
    Public Interface IDDSFileMip
        Inherits IMipmap

#Region "Properties"
        ReadOnly Property RawImageData As Byte()
        ReadOnly Property RawImageDataSize As Integer
#End Region

    End Interface
End Namespace
