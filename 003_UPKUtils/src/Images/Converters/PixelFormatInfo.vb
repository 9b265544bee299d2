Imports System
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Images.Converters
''' <summary>
''' Holds only the shared factory Create and has no fields, so callers never need an instance.
''' </summary>
Public Class PixelFormatInfo
    ''' <summary>
    ''' Maps a package pixel format to its block layout. A8R8G8B8 and B8G8R8A8 share one info. Any
    ''' other unlisted format throws, so Nothing is never returned.
    ''' </summary>
    Public Shared Function Create(pixelFormat As UPixelFormat) As IPixelFormatInfo
        Dim pixelFormatInfo As IPixelFormatInfo = Nothing

        ' The If chain checks the format one case at a time, and each match builds a fresh info
        ' object, so two calls for the same format return separate instances.
        If pixelFormat = UPixelFormat.PF_G8 Then
            pixelFormatInfo = New PF_G8Info()
        ElseIf pixelFormat = UPixelFormat.PF_A8R8G8B8 OrElse pixelFormat = UPixelFormat.PF_B8G8R8A8 Then
            ' Both formats reach the same parameterless constructor, so the returned objects are
            ' built the same way and nothing in them tells the two channel orders apart.
            pixelFormatInfo = New PF_A8R8G8B8Info()
        ElseIf pixelFormat = UPixelFormat.PF_V8U8 Then
            pixelFormatInfo = New PF_V8U8Info()
        ElseIf pixelFormat = UPixelFormat.PF_DXT1 Then
            pixelFormatInfo = New PF_DXT1Info()
        ElseIf pixelFormat = UPixelFormat.PF_DXT3 Then
            pixelFormatInfo = New PF_DXT3Info()
        ElseIf pixelFormat = UPixelFormat.PF_DXT5 Then
            pixelFormatInfo = New PF_DXT5Info()
        ElseIf pixelFormat = UPixelFormat.PF_BC4 Then
            pixelFormatInfo = New PF_BC4Info()
        ElseIf pixelFormat = UPixelFormat.PF_BC5 Then
            pixelFormatInfo = New PF_BC5Info()
        ElseIf pixelFormat = UPixelFormat.PF_BC7 Then
            pixelFormatInfo = New PF_BC7Info()
        Else
            ' String.Format renders the enum by its name, or by its number when the value has no
            ' defined name.
            Throw New InvalidOperationException(String.Format("Pixel format {0} not supported", pixelFormat))
        End If

        Return pixelFormatInfo
    End Function
End Class
End Namespace
