Namespace Images
    ''' <summary>
    ''' Picks the converter class that matches a texture's pixel format and hands it back through
    ''' the IPixelFormatConverter interface, so callers never need to know which concrete converter
    ''' they got.
    ''' </summary>
    Public Class PixelFormatConverter

        ''' <summary>
        ''' Returns a new converter on every call. Any format not listed throws
        ''' InvalidOperationException rather than returning Nothing.
        ''' </summary>
        Public Shared Function Create(pixelFormat As Adapters.Objects.Textures.UPixelFormat) As IPixelFormatConverter

            Dim converter As IPixelFormatConverter = Nothing

            ' Each format maps to exactly one converter, so the order of these tests does not
            ' change the result.
            If (pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_G8) Then
                converter = New PF_G8Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_A8R8G8B8 OrElse pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_B8G8R8A8 Then
                converter = New PF_A8R8G8B8Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_V8U8 Then
                converter = New PF_V8U8Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_DXT1 Then
                converter = New PF_DXT1Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_DXT3 Then
                converter = New PF_DXT3Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_DXT5 Then
                converter = New PF_DXT5Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_BC4 Then
                converter = New PF_BC4Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_BC5 Then
                converter = New PF_BC5Converter()
            ElseIf pixelFormat = Adapters.Objects.Textures.UPixelFormat.PF_BC7 Then
                converter = New PF_BC7Converter()
            Else
                ' The enum is interpolated, so the message shows the format's name, or its raw
                ' number if the value is undefined.
                Throw New InvalidOperationException($"Pixel format {pixelFormat} not supported")
            End If

            Return converter
        End Function

    End Class
End Namespace
