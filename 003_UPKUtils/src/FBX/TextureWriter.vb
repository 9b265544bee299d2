' Exports the texture that a material reference resolves to as a PNG file in a given directory,
' and returns that file or Nothing. The mesh LOD maps the material to a texture, and the storage
' resolver supplies the first mip whose data can be resolved. A converter for the texture's pixel
' format turns that data into BGRA, and the injected saveBitmap callback writes the file.
Imports System.IO
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters

Namespace FBX
''' <summary>
''' Texture writer.
''' </summary>
Public Class TextureWriter
    Implements ITextureWriter

    Private ReadOnly _lod As IMeshLODAdapter
    Private ReadOnly _externalStorageResolver As IExternalStorageResolver
    Private ReadOnly _saveBitmap As Action(Of FileInfo, Coords, Byte())

    Public Sub New(lod As IMeshLODAdapter, externalStorageResolver As IExternalStorageResolver, saveBitmap As Action(Of FileInfo, Coords, Byte()))
        _lod = lod
        _externalStorageResolver = externalStorageResolver
        _saveBitmap = saveBitmap
    End Sub

    ''' <summary>
    ''' Writes the texture.
    ''' </summary>
    ''' <param name="directory">The directory.</param>
    ''' <param name="materialRef">The material reference.</param>
    ''' <returns>Path to texture.</returns>
    Public Function WriteTexture(directory As DirectoryInfo, materialRef As IObjectReferenceAdapter) As FileInfo Implements ITextureWriter.WriteTexture
        ' Stays Nothing when the texture, a resolved mip or its image data is missing, and no file
        ' is written in those cases.
        Dim result As FileInfo = Nothing
        Dim texture = _lod.ResolveTexture(materialRef)
        If texture IsNot Nothing Then
            Dim mipmap = texture.GetFirstResolvedMip(_externalStorageResolver)
            If mipmap IsNot Nothing Then
                ' Get image data (only compression levels)
                Dim imageData = mipmap.GetImageData(_externalStorageResolver, False).Data

                If imageData IsNot Nothing Then
                    ' Create converter
                    Dim converter = PixelFormatInfo.Create(texture.PixelFormat).CreateConverter(texture.EncodingProfile)

                    ' Sizes
                    Dim sourceSize As New Coords(mipmap.SizeX, mipmap.SizeY)
                    ' The converter gets the mip's own size, this last-mip size and the sub-mip
                    ' index. The bitmap is still saved at sourceSize.
                    Dim targetSize As New Coords(mipmap.LastMipSizeX, mipmap.LastMipSizeY)

                    ' Get bgra data
                    Dim bgraData = converter.ToBGRAImageData(sourceSize, targetSize, mipmap.SubMipIndex, imageData)

                    ' Save bitmap
                    Dim fullPath As String = Path.Combine(directory.FullName, texture.ObjectId.GetFileName(".png"))
                    ' The name is derived only from the texture's object id, so materials that
                    ' resolve to the same texture target the same file.
                    result = New FileInfo(fullPath)

                    _saveBitmap(result, sourceSize, bgraData)
                End If
            End If
        End If

        Return result
    End Function
End Class
End Namespace
