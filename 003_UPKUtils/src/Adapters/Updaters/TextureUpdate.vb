' Bundles a texture adapter with the update data to apply to it and, optionally, the offsets its
' mips had before the update. The texture and update data must not be Nothing, and the constructor
' throws ArgumentNullException naming the missing one.
Imports System
Imports System.Collections.Generic
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.TexturePacks

Namespace Adapters.Updaters
    Public Class TextureUpdate
        Private _Texture As ITexture2DAdapter
        ''' <summary>
        ''' Not checked in the constructor, so it may be Nothing.
        ''' </summary>
        Private _OriginalMipOffsets As IEnumerable(Of Long)
        Private _TextureEntry As ITextureUpdateData

        Public Sub New(texture As ITexture2DAdapter, update As ITextureUpdateData, originalMipOffsets As IEnumerable(Of Long))
            If (texture Is Nothing) Then
                Throw New ArgumentNullException("texture")
            End If
            If (update Is Nothing) Then
                Throw New ArgumentNullException("update")
            End If
            Me._Texture = texture
            Me._TextureEntry = update
            Me._OriginalMipOffsets = originalMipOffsets
        End Sub

        Public ReadOnly Property Texture As ITexture2DAdapter
            Get
                Return Me._Texture
            End Get
        End Property

        Public ReadOnly Property OriginalMipOffsets As IEnumerable(Of Long)
            Get
                Return Me._OriginalMipOffsets
            End Get
        End Property

        Public ReadOnly Property TextureEntry As ITextureUpdateData
            Get
                Return Me._TextureEntry
            End Get
        End Property
    End Class
End Namespace
