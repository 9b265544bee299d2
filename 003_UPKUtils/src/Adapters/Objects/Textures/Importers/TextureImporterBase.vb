' Builds the export mipmaps for a texture update by pairing imported mip images with the storage
' settings of the texture's existing mipmaps. Subclasses decide how one export mip is built and
' how each import mip is derived from the one produced before it. GetExportMips first drops
' zero-sized imports and empty existing mips. It then walks the imports in order, taking each
' one's compression and external-file flags from the existing mip aligned from the end of the
' list.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images

Namespace Adapters.Objects.Textures.Importers
    Public MustInherit Class TextureImporterBase(Of TImportMip As IMipmap, TExportMip)

        Protected MustOverride Function CreateExportMipMap(mipmap As TImportMip, packageTexturePixelFormat As UPixelFormat, compressionFlag As CompressionFlag, isExternalFile As Boolean) As TExportMip

        ''' <summary>
        ''' Called once per source mip with the previously produced mip, which is Nothing on the
        ''' first call; the result is exported and becomes the next call's previous mip.
        ''' </summary>
        Protected MustOverride Function GetNextMipmap(previousMipMap As TImportMip, mipmap As TImportMip) As TImportMip

        Protected Sub New()
        End Sub

        Public Function GetExportMips(allOldMips As IEnumerable(Of IMipmapStorage), packageTexturePixelFormat As UPixelFormat, importMips As IEnumerable(Of TImportMip), enableExternalStorage As Boolean) As IEnumerable(Of TExportMip)

            Dim sourceMips As TImportMip() = importMips.Where(Function(x) x.SizeX <> 0 AndAlso x.SizeY <> 0).ToArray()
            Dim uncompressedMipmaps = allOldMips.Where(Function(x) Not x.IsEmpty).ToArray()

            Dim exportMipmaps As List(Of TExportMip) = New List(Of TExportMip)()
            Dim packageMipmapCount As Integer = uncompressedMipmaps.Count()
            ' At least one non-empty existing mip is required. With exactly one, only the first
            ' import is exported, and First throws if every import was zero-sized.
            If packageMipmapCount = 0 Then
                Throw New InvalidOperationException("Attempting to update a texture without any used mipmaps")
            ElseIf packageMipmapCount = 1 Then

                ' Only 1 mipmap
                exportMipmaps.Add(Me.CreateExportMipMap(sourceMips.First(), packageTexturePixelFormat, uncompressedMipmaps.First().CompressionFlag, uncompressedMipmaps.First().IsExternalFile))

            Else
                ' The last existing mip's flag is applied to every export mip when external
                ' storage is disabled.
                Dim compressionType As CompressionFlag = uncompressedMipmaps.Last().CompressionFlag

                ' Multiple mipmaps
                Dim previousMipmap As TImportMip = Nothing
                Dim sourceMipmapsCount As Integer = sourceMips.Count()
                For mipIndex = 0 To sourceMipmapsCount - 1

                    Dim useSourceMipmap As TImportMip = sourceMips(mipIndex)

                    Dim nextMipmapToExport As TImportMip = Me.GetNextMipmap(previousMipmap, useSourceMipmap)

                    '  Try to use a mip with a size inferior to the existing mipmap from the package
                    Dim currentPackageMipIndex As Integer = uncompressedMipmaps.Count() - sourceMipmapsCount + mipIndex
                    ' Aligns the ends of both lists: with 5 package mips and 3 sources the indices
                    ' are 2, 3, 4; with 7 sources they are -2..4, and clamping gives 0, 0, 0, 1,
                    ' 2, 3, 4.
                    currentPackageMipIndex = Math.Max(currentPackageMipIndex, 0)
                    currentPackageMipIndex = Math.Min(currentPackageMipIndex, packageMipmapCount - 1)

                    Dim currentPackageMipmap As IMipmapStorage = uncompressedMipmaps(currentPackageMipIndex)
                    Dim isExternalFile As Boolean = currentPackageMipmap.IsExternalFile
                    Dim compressionFlag As CompressionFlag = currentPackageMipmap.CompressionFlag

                    ' Without external storage every mip is kept inline and shares one compression
                    ' flag.
                    If Not enableExternalStorage Then
                        isExternalFile = False
                        compressionFlag = compressionType
                    End If

                    exportMipmaps.Add(Me.CreateExportMipMap(nextMipmapToExport, packageTexturePixelFormat, compressionFlag, isExternalFile))

                    previousMipmap = nextMipmapToExport
                Next
            End If

            Return exportMipmaps

        End Function
    End Class
End Namespace
