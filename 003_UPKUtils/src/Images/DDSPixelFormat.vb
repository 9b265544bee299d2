' Holds the pixel-format block of a DDS header as eight unsigned 32-bit fields and converts it to
' and from the library's UPixelFormat values. Read and GetBytes use the same field order, Size
' first and ABitMask last, so a block written by GetBytes reads back field for field.
' FromUPixelFormat builds a block for writing, while GetUPixelFormat classifies one that was read.
Imports System.IO
Imports System.Runtime.InteropServices
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Images
    Public Class DDSPixelFormat

        ''' <summary>
        ''' The default of 32 matches the eight 4-byte fields that GetBytes emits.
        ''' </summary>
        Public Property Size As UInteger = 32 ' Pixelformat Size = 32
        Public Property Flags As UInteger
        Public Property FourCC As UInteger
        Public Property RGBBitCount As UInteger
        Public Property RBitMask As UInteger
        Public Property GBitMask As UInteger
        Public Property BBitMask As UInteger
        Public Property ABitMask As UInteger

        ''' <summary>
        ''' Consumes exactly 32 bytes from the reader's current position and overwrites every field
        ''' with what the stream holds, Size included.
        ''' </summary>
        Public Sub Read(reader As BinaryReader)
            Me.Size = reader.ReadUInt32()
            Me.Flags = reader.ReadUInt32()
            Me.FourCC = reader.ReadUInt32()
            Me.RGBBitCount = reader.ReadUInt32()
            Me.RBitMask = reader.ReadUInt32()
            Me.GBitMask = reader.ReadUInt32()
            Me.BBitMask = reader.ReadUInt32()
            Me.ABitMask = reader.ReadUInt32()
        End Sub


        Public Function GetUPixelFormat(Optional ByVal throwNotSupported As Boolean = True) As UPixelFormat
            Dim fourCCStr = System.Text.Encoding.ASCII.GetString(System.BitConverter.GetBytes(FourCC))

            ' The FourCC branches compare Flags by equality, so a block carrying any extra flag
            ' skips them. The uncompressed branch instead tests for the RGB and ALPHAPIXELS bits,
            ' and it also needs FourCC to be zero and all four masks to match.
            If Flags = UConstants.DXT.DDPF.FOURCC AndAlso FourCC = UConstants.DXT.DXTFOURCC.DXT1 Then
                Return UPixelFormat.PF_DXT1
            ElseIf Flags = UConstants.DXT.DDPF.FOURCC AndAlso FourCC = UConstants.DXT.DXTFOURCC.DXT3 Then
                Return UPixelFormat.PF_DXT3
            ElseIf Flags = UConstants.DXT.DDPF.FOURCC AndAlso FourCC = UConstants.DXT.DXTFOURCC.DXT5 Then
                Return UPixelFormat.PF_DXT5
            ElseIf (Flags And UConstants.DXT.DDPF.RGB) <> 0 AndAlso (Flags And UConstants.DXT.DDPF.ALPHAPIXELS) <> 0 AndAlso FourCC = 0 AndAlso RBitMask = 16711680 And GBitMask = 65280 And BBitMask = 255 And ABitMask = 4278190080 Then
                'A8R8G8B8
                Return UPixelFormat.PF_A8R8G8B8
            ElseIf Flags = UConstants.DXT.DDPF.FOURCC AndAlso FourCC = UConstants.DXT.DXTFOURCC.BC4U Then
                Return UPixelFormat.PF_BC4
            ElseIf Flags = UConstants.DXT.DDPF.FOURCC AndAlso (FourCC = UConstants.DXT.DXTFOURCC.BC5U OrElse FourCC = UConstants.DXT.DXTFOURCC.ATI2) Then
                Return UPixelFormat.PF_BC5
            End If

            ' When throwNotSupported is False, an unmatched block returns
            ' UPixelFormat.NotSupported. Otherwise the exception shows the flags in hex and the
            ' FourCC as ASCII text.
            If throwNotSupported Then
                Dim fourCCText = System.Text.Encoding.ASCII.GetString(System.BitConverter.GetBytes(Me.FourCC))
                Throw New NotSupportedException($"Unsupported dds pixel format. Flags: {Flags:X}, FourCC: {fourCCText}")
            Else
                Return UPixelFormat.NotSupported
            End If
        End Function

        Public Shared Function FromUPixelFormat(pixelFormat As UPixelFormat) As DDSPixelFormat
            Dim fmt As New DDSPixelFormat()
            Select Case pixelFormat
                Case UPixelFormat.PF_DXT1
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.DXT1
                Case UPixelFormat.PF_DXT3
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.DXT3
                Case UPixelFormat.PF_DXT5
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.DXT5
                ' These four formats share one 32-bit RGB-plus-alpha layout. Reading such a block
                ' back through GetUPixelFormat therefore yields PF_A8R8G8B8, whichever of the four
                ' was written.
                Case UPixelFormat.PF_G8, UPixelFormat.PF_A8R8G8B8, UPixelFormat.PF_B8G8R8A8, UPixelFormat.PF_V8U8
                    fmt.Flags = UConstants.DXT.DDPF.RGB Or UConstants.DXT.DDPF.ALPHAPIXELS
                    fmt.RGBBitCount = 32
                    fmt.RBitMask = 16711680
                    fmt.GBitMask = 65280
                    fmt.BBitMask = 255
                    fmt.ABitMask = 4278190080UI
                Case UPixelFormat.PF_BC4
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.BC4U
                Case UPixelFormat.PF_BC5
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.BC5U
                ' PF_BC7 only sets the DX10 FourCC. GetUPixelFormat has no DX10 branch, so a block
                ' built this way does not map back to a format.
                Case UPixelFormat.PF_BC7
                    fmt.Flags = UConstants.DXT.DDPF.FOURCC
                    fmt.FourCC = UConstants.DXT.DXTFOURCC.DX10
                Case Else
                    Throw New NotSupportedException("Pixel format not supported")

            End Select

            Return fmt
        End Function


        ''' <summary>
        ''' BitConverter uses the host's byte order, so the 32-byte result is little-endian on
        ''' little-endian machines. Each ToArray makes a new array at every Concat step.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Return BitConverter.GetBytes(Me.Size).
                Concat(BitConverter.GetBytes(Me.Flags)).ToArray().
                Concat(BitConverter.GetBytes(Me.FourCC)).ToArray().
                Concat(BitConverter.GetBytes(Me.RGBBitCount)).ToArray().
                Concat(BitConverter.GetBytes(Me.RBitMask)).ToArray().
                Concat(BitConverter.GetBytes(Me.GBitMask)).ToArray().
                Concat(BitConverter.GetBytes(Me.BBitMask)).ToArray().
                Concat(BitConverter.GetBytes(Me.ABitMask)).ToArray()
        End Function

    End Class
End Namespace
