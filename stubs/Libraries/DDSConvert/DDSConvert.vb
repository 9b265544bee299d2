' Small replacement for DDSConvert.Utils, which no registry serves; members = only those the project calls.
' Hands on to BCnEncoder.Net's BcDecoder and turns its RGBA pixels into BGRA (4 bytes per pixel, width * height).
' Blocks are 4x4 pixels, so sizes that are not multiples of 4 (small mips such as 2x2 or 1x1) are decoded as
' whole blocks and cropped.
Namespace DDSConvert.Utils
    Public Class DDSConvert
        ''' <param name="format">1 DXT1, 2 DXT3, 3 DXT5, 4 BC4, 5 BC5, 7 BC7.</param>
        Public Shared Function ConvertToBGRA(data As Byte(), width As Integer, height As Integer, format As Integer) As Byte()
            Dim compression As BCnEncoder.Shared.CompressionFormat
            Select Case format
                Case 1 : compression = BCnEncoder.Shared.CompressionFormat.Bc1WithAlpha
                Case 2 : compression = BCnEncoder.Shared.CompressionFormat.Bc2
                Case 3 : compression = BCnEncoder.Shared.CompressionFormat.Bc3
                Case 4 : compression = BCnEncoder.Shared.CompressionFormat.Bc4
                Case 5 : compression = BCnEncoder.Shared.CompressionFormat.Bc5
                Case 7 : compression = BCnEncoder.Shared.CompressionFormat.Bc7
                Case Else : Throw New System.NotSupportedException($"DDSConvert: format {format} is not supported.")
            End Select
            Dim paddedWidth = ((width + 3) \ 4) * 4
            Dim paddedHeight = ((height + 3) \ 4) * 4
            Dim pixels = New BCnEncoder.Decoder.BcDecoder().DecodeRaw(data, paddedWidth, paddedHeight, compression)
            Dim result = New Byte(width * height * 4 - 1) {}
            For y = 0 To height - 1
                For x = 0 To width - 1
                    Dim p = pixels(y * paddedWidth + x)
                    Dim i = (y * width + x) * 4
                    result(i) = p.b
                    result(i + 1) = p.g
                    result(i + 2) = p.r
                    result(i + 3) = p.a
                Next
            Next
            Return result
        End Function
    End Class
End Namespace
