' Holds the five 32-bit fields of the DX10 extension header of a DDS file. Read takes them from a
' BinaryReader and GetBytes writes them back in the same order. FromUPixelFormat builds a header
' for writing a package texture out as DDS. GetUPixelFormat maps the DXGI format read from a file
' back to the package pixel format, so reading and writing share one field layout.
Imports System.IO

Namespace Images
    Public Class DDSDXT10Header
        Public Property DxgiFormat As UInteger
        Public Property ResourceDimension As UInteger
        Public Property MiscFlag As UInteger
        Public Property ArraySize As UInteger
        Public Property MiscFlag2 As UInteger

        ''' <summary>
        ''' Consumes exactly 20 bytes in declaration order, and GetBytes must keep that order for a
        ''' written header to read back identically.
        ''' </summary>
        Public Sub Read(reader As BinaryReader)
            DxgiFormat = reader.ReadUInt32
            ResourceDimension = reader.ReadUInt32
            MiscFlag = reader.ReadUInt32
            ArraySize = reader.ReadUInt32
            MiscFlag2 = reader.ReadUInt32
        End Sub

        ''' <summary>
        ''' Only PF_BC7 produces a header, and every other format returns Nothing, which callers
        ''' must take as meaning no DX10 header. MiscFlag is never set, so it stays 0.
        ''' </summary>
        Public Shared Function [FromUPixelFormat](pixelFormat As UPK.Utils.Adapters.Objects.Textures.UPixelFormat) As DDSDXT10Header
            Dim dxtHeader10 As DDSDXT10Header = Nothing

            Select Case pixelFormat
                'Project S
                Case UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_BC7
                    dxtHeader10 = New DDSDXT10Header()
                    dxtHeader10.DxgiFormat = UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC7_TYPELESS
                    dxtHeader10.ResourceDimension = UConstants.DXT.D3D10_RESOURCE_DIMENSION.D3D10_RESOURCE_DIMENSION_TEXTURE2D
                    dxtHeader10.ArraySize = 1
                    dxtHeader10.MiscFlag2 = 1
            End Select

            Return dxtHeader10
        End Function

        ''' <summary>
        ''' BitConverter uses the host byte order, and the five fields concatenate to 20 bytes.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Return BitConverter.GetBytes(DxgiFormat).
                           Concat(BitConverter.GetBytes(ResourceDimension)).
                           Concat(BitConverter.GetBytes(MiscFlag)).
                           Concat(BitConverter.GetBytes(ArraySize)).
                           Concat(BitConverter.GetBytes(MiscFlag2)).ToArray
        End Function


        ''' <summary>
        ''' Each BC family folds its typeless, unorm, srgb or snorm variants into one package
        ''' format. For example, BC7_UNORM_SRGB reads as PF_BC7, and FromUPixelFormat then writes
        ''' that back as BC7_TYPELESS.
        ''' </summary>
        Public Function GetUPixelFormat(Optional throwNotSupported As Boolean = True) As UPK.Utils.Adapters.Objects.Textures.UPixelFormat
            'Handle SF formats
            Select Case DxgiFormat
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC1_TYPELESS,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC1_UNORM,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC1_UNORM_SRGB
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_DXT1
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC2_TYPELESS,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC2_UNORM,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC2_UNORM_SRGB
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_DXT3
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC3_TYPELESS,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC3_UNORM,
                     UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC3_UNORM_SRGB
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_DXT5
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC4_SNORM,
                         UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC4_TYPELESS,
                         UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC4_UNORM
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_BC4
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC5_SNORM,
                        UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC5_TYPELESS,
                        UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC5_UNORM
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_BC5
                Case UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC7_UNORM,
                        UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC7_TYPELESS,
                        UConstants.DXT.DXGI_FORMAT.DXGI_FORMAT_BC7_UNORM_SRGB
                    Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.PF_BC7
                ' An unknown format either throws with the value in hex, or returns NotSupported
                ' when throwNotSupported is False so the caller can still inspect the header.
                Case Else
                    If throwNotSupported Then
                        Throw New NotSupportedException($"Unsupported dds pixel format. DxgiFormat: {DxgiFormat:X}")
                    Else
                        Return UPK.Utils.Adapters.Objects.Textures.UPixelFormat.NotSupported
                    End If
            End Select
        End Function
    End Class
End Namespace
