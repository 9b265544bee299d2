' Wraps the outcome of updating one texture: the object's identifier, the update data that drove
' it, the resulting mipmaps and, optionally, the file offsets its mips had before the update. The
' constructor turns each incoming mipmap adapter into a MipmapUpdateResult once and keeps them as
' an array. NewMips therefore returns a fixed snapshot. HasOriginalMipOffset lets callers ask
' whether an offset belonged to the texture's original mips.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.TexturePacks

Namespace Adapters.Updaters.Results

    Public Class TextureUpdateResult
        Implements ITextureUpdateResult
        Private ReadOnly _id As IGlobalObjectIdentifier
        Private ReadOnly _newMips As IEnumerable(Of IMipmapUpdateResult)
        Private ReadOnly _textureEntry As ITextureUpdateData
        Private ReadOnly _originalMipOffsets As IEnumerable(Of Long)

        Public Sub New(id As IGlobalObjectIdentifier, textureEntry As ITextureUpdateData,
                       originalMipOffsets As IEnumerable(Of Long),
                       newMips As IEnumerable(Of IMipmapAdapter))
            ' Only the update data and the mip list are checked. A Nothing id is stored as is, and
            ' a Nothing offset list makes HasOriginalMipOffset return False.
            If textureEntry Is Nothing Then Throw New ArgumentNullException(NameOf(textureEntry))
            If newMips Is Nothing Then Throw New ArgumentNullException(NameOf(newMips))

            _id = id
            _textureEntry = textureEntry
            _originalMipOffsets = originalMipOffsets
            ' ToArray runs the projection now, so later changes to the source sequence do not
            ' alter NewMips, and Count in ToString walks an array.
            _newMips = newMips.Select(Function(x) New MipmapUpdateResult(x)).ToArray
        End Sub

        Public ReadOnly Property ObjectId As IGlobalObjectIdentifier Implements ITextureUpdateResult.ObjectId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property NewMips As IEnumerable(Of IMipmapUpdateResult) Implements ITextureUpdateResult.NewMips
            Get
                Return _newMips
            End Get
        End Property

        Public ReadOnly Property TextureEntry As ITextureUpdateData Implements ITextureUpdateResult.TextureEntry
            Get
                Return _textureEntry
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"TextureUpdateResult: {_id}, Mipmaps: {_newMips.Count()}"
        End Function

        Public Function HasOriginalMipOffset(offset As Long) As Boolean Implements ITextureUpdateResult.HasOriginalMipOffset
            If _originalMipOffsets Is Nothing Then
                Return False
            Else
                Return _originalMipOffsets.Contains(offset)
            End If
        End Function
    End Class
End Namespace
