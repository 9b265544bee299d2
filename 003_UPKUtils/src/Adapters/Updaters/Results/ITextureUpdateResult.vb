' Declares the result for one texture, linking its object identifier, new mips and texture pack
' entry, with a Boolean check against an original mip offset.
Imports UPK.Utils.TexturePacks

Namespace Adapters.Updaters.Results
    Public Interface ITextureUpdateResult

#Region "Properties"
        ReadOnly Property ObjectId As IGlobalObjectIdentifier
        ReadOnly Property NewMips As IEnumerable(Of IMipmapUpdateResult)
        ReadOnly Property TextureEntry As ITextureUpdateData
#End Region

#Region "Methods"
        Function HasOriginalMipOffset(offset As Long) As Boolean
#End Region

    End Interface
End Namespace
