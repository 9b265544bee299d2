' Wraps an FTextureEntry together with the texture pack directory so it can be handed out as
' ITextureUpdateData. Every property forwards to the wrapped entry. GetMip and GetMips add the
' stored directory, which the entry needs to find its TFC files.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles
Namespace TexturePacks
    ''' <summary>
    ''' Adapter for <see cref="FTextureEntry"/> to support <see cref="ITextureUpdateData"/> as framework for changes in interface of ITextureUpdateData
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TextureEntryAdapter
        Implements ITextureUpdateData
        Private ReadOnly _value As FTextureEntry
        Private ReadOnly _texturePackDir As System.IO.DirectoryInfo
        Public Sub New(value As FTextureEntry, texturePackDir As System.IO.DirectoryInfo)
            ' Only value is checked, and the failure is an InvalidOperationException;
            ' texturePackDir is first used when a mip is requested.
            If value Is Nothing Then
                Throw New InvalidOperationException("value")
            End If
            Me._value = value
            Me._texturePackDir = texturePackDir
        End Sub

        Public ReadOnly Property TextureId As IObjectIdentifier Implements ITextureUpdateData.TextureId
            Get
                Return Me._value.TextureId
            End Get
        End Property

        Public ReadOnly Property TFCName As String Implements ITextureUpdateData.TFCName
            Get
                Return Me._value.TFCName
            End Get
        End Property

        ''' <summary>
        ''' Reports the TFC group's index only, and it is -1 when the texture has only local mips.
        ''' </summary>
        Public ReadOnly Property TFCIndex As Int32 Implements ITextureUpdateData.TFCIndex
            Get
                Return Me._value.TFCIndex
            End Get
        End Property

        ''' <summary>
        ''' Like SizeY, throws only if the wrapped entry has no mips at all, which Read and Create
        ''' never produce.
        ''' </summary>
        Public ReadOnly Property SizeX As UInt32 Implements ITextureUpdateData.SizeX
            Get
                Return Me._value.SizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32 Implements ITextureUpdateData.SizeY
            Get
                Return Me._value.SizeY
            End Get
        End Property

        Public ReadOnly Property MipCount As Int32 Implements ITextureUpdateData.MipCount
            Get
                Return Me._value.MipCount
            End Get
        End Property

        Public Function GetMip(mipIndex As Int32,
                               nextMipOffset As Int64, profile As IPackageProfile,
                               compressionFlag As CompressionFlag) As FTexture2DMipMap Implements ITextureUpdateData.GetMip
            ' Indices below the entry's TFC mip count yield external mips, while higher ones read
            ' local mip data from disk on each call.
            Return Me._value.GetMip(Me._texturePackDir, mipIndex, nextMipOffset, profile, compressionFlag)
        End Function

        Public Function GetMips(nextMipOffset As Int64, profile As IPackageProfile) As IEnumerable(Of FTexture2DMipMap) Implements ITextureUpdateData.GetMips
            ' Returns every mip in index order, with nextMipOffset advanced across them as in
            ' FTextureEntry.GetMips.
            Return Me._value.GetMips(Me._texturePackDir, nextMipOffset, profile)
        End Function
    End Class
End Namespace
