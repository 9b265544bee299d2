' Maps pixel formats to output folder names and reports whether a format carries alpha.
Namespace Adapters.Objects.Textures
Public Module UPixelFormatUtils

    Public Function GetPixelFormatFolder(pixelFormat As UPixelFormat) As String
        ' The four 8-bit-per-channel formats listed here share one folder name. Every other format
        ' uses its enum name.
        If pixelFormat = UPixelFormat.PF_A8R8G8B8 OrElse pixelFormat = UPixelFormat.PF_G8 OrElse pixelFormat = UPixelFormat.PF_V8U8 OrElse pixelFormat = UPixelFormat.PF_B8G8R8A8 Then
            Return "B8G8R8A8"
        Else
            Return pixelFormat.ToString()
        End If
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function GetHasAlphaChannel(pixelFormat As UPixelFormat) As Boolean
        ' Only these five formats return True; every other format, including PF_G8 and PF_V8U8,
        ' returns False.
        Return pixelFormat = UPixelFormat.PF_DXT3 OrElse pixelFormat = UPixelFormat.PF_DXT5 OrElse pixelFormat = UPixelFormat.PF_BC7 OrElse pixelFormat = UPixelFormat.PF_A8R8G8B8 OrElse pixelFormat = UPixelFormat.PF_B8G8R8A8
    End Function
End Module
End Namespace
