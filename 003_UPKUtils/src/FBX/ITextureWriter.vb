' Declares writing a material's texture into a directory and returning the written file.
Imports UPK.Utils.Adapters

Namespace FBX
    Public Interface ITextureWriter

#Region "Methods"
        Function WriteTexture(directory As System.IO.DirectoryInfo, materialRef As IObjectReferenceAdapter) As System.IO.FileInfo
#End Region

    End Interface
End Namespace
