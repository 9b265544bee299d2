' Reads and writes the main DDS header that follows the 4-byte identifier, plus the DX10 extension
' when present. Read fills the fields in file order and delegates the pixel-format block to
' DDSPixelFormat. When that block's FourCC is DX10, Read also reads a DDSDXT10Header. UPixelFormat
' is then taken from whichever of the two decides the format. GetBytes writes the same layout
' back.
Imports System.IO

Namespace Images
    Public Class DDSHeader
        Public Property Size As UInteger = 124
        Public Property Flags As UInteger
        Public Property Height As UInteger
        Public Property Width As UInteger
        Public Property PitchOrLineSize As UInteger
        Public Property Depth As UInteger
        ''' <summary>
        ''' Counts the main image, and DDSFile treats 0 as a single level.
        ''' </summary>
        Public Property MipMapCount As UInteger
        Public Property Reserved1 As UInteger 'Sized of 11 UINT
        Public Property PixelFormat As DDSPixelFormat
        Public Property Caps As UInteger
        Public Property Caps2 As UInteger
        Public Property Caps3 As UInteger
        Public Property Caps4 As UInteger
        Public Property Reserved2 As UInteger
        Public Property DXT10Header As DDSDXT10Header
        ''' <summary>
        ''' Never read from or written to the file, and it is only set by Read.
        ''' </summary>
        Public Property UPixelFormat As UPK.Utils.Adapters.Objects.Textures.UPixelFormat

        Public Sub Read(reader As BinaryReader, Optional throwNotSupported As Boolean = True)
            Me.Size = reader.ReadUInt32
            Me.Flags = reader.ReadUInt32
            Me.Height = reader.ReadUInt32
            Me.Width = reader.ReadUInt32
            Me.PitchOrLineSize = reader.ReadUInt32
            Me.Depth = reader.ReadUInt32
            Me.MipMapCount = reader.ReadUInt32
            Me.Reserved1 = reader.ReadUInt32
            ' Skips the remaining ten reserved words, so their values are discarded.
            For i = 0 To 9
                reader.ReadUInt32()
            Next

            Me.PixelFormat = New DDSPixelFormat()
            Me.PixelFormat.Read(reader)

            Me.Caps = reader.ReadUInt32
            Me.Caps2 = reader.ReadUInt32
            Me.Caps3 = reader.ReadUInt32
            Me.Caps4 = reader.ReadUInt32
            Me.Reserved2 = reader.ReadUInt32


            ' The DX10 header sits directly after Reserved2 and before any image data, so it must
            ' be read here, before the caller reads mips.
            If Me.PixelFormat.FourCC = UConstants.DXT.DXTFOURCC.DX10 Then
                Me.DXT10Header = New DDSDXT10Header()
                Me.DXT10Header.Read(reader)
                Me.UPixelFormat = DXT10Header.GetUPixelFormat(throwNotSupported)
            Else
                Me.UPixelFormat = PixelFormat.GetUPixelFormat(throwNotSupported)
            End If
        End Sub

        ''' <summary>
        ''' Reserved1 is written as read but the other ten reserved words are written as zero, so a
        ''' read and write round trip differs only there.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim header As Byte() = BitConverter.GetBytes(Me.Size)
            header = header.Concat(BitConverter.GetBytes(Me.Flags)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Height)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Width)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.PitchOrLineSize)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Depth)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.MipMapCount)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Reserved1)).ToArray
            Dim reservedValue As UInteger = &H0
            For i = 0 To 9
                header = header.Concat(BitConverter.GetBytes(reservedValue)).ToArray
            Next

            header = header.Concat(Me.PixelFormat.GetBytes).ToArray

            header = header.Concat(BitConverter.GetBytes(Me.Caps)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Caps2)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Caps3)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Caps4)).ToArray
            header = header.Concat(BitConverter.GetBytes(Me.Reserved2)).ToArray

            ' DXT10Header must be set whenever FourCC is DX10, for example from
            ' DDSDXT10Header.FromUPixelFormat for PF_BC7.
            If Me.PixelFormat.FourCC = UConstants.DXT.DXTFOURCC.DX10 Then
                header = header.Concat(Me.DXT10Header.GetBytes).ToArray()
            End If

            Return header
        End Function
    End Class
End Namespace
