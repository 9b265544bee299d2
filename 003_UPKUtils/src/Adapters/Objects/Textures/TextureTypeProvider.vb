' Guesses a texture's role from its name. Digits are stripped out first, and then the result is
' matched against suffix groups in a fixed order, where the first match wins. A texture with a
' single mipmap that matched nothing counts as UI.
Namespace Adapters.Objects.Textures
Public Class TextureTypeProvider
    Private Shared _digitChars As IEnumerable(Of Char) = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}

    Public Shared Function GetTextureType(textureName As String, isSingleMipMap As Boolean) As TextureType
        Dim textureType As TextureType = TextureType.Other

        ' Digits are removed anywhere in the name, not just at its end. For example, "Rock_N01"
        ' becomes "Rock_N" and then matches the Normal suffixes.
        Dim name = New String(textureName.Where(Function(x) Not _digitChars.Contains(x)).ToArray())

        ' "Cubemap" anywhere in the name, in any case, takes precedence over every suffix rule.
        If name.Contains("Cubemap", StringComparison.InvariantCultureIgnoreCase) Then
            textureType = TextureType.Cubemap
        ElseIf EndsWith(name, "_d", "_d_var", "_d_") Then
            textureType = TextureType.Texture
        ElseIf EndsWith(name, "_n", "_n_", "_nnew", "_nblur", "_n_var") Then
            textureType = TextureType.Normal
        ElseIf EndsWith(name, "_s", "_s_", "_sp", "_spec") Then
            textureType = TextureType.Specular
        ElseIf EndsWith(name, "_e", "_e_") Then
            textureType = TextureType.Emissive
        ElseIf EndsWith(name, "_o", "_o_") Then
            textureType = TextureType.Occlusion
        ElseIf EndsWith(name, "_m", "_m_", "_rgbm", "_cm") Then
            textureType = TextureType.Mask
        End If

        If isSingleMipMap Then
            If textureType = TextureType.Other Then
                textureType = TextureType.UI
            End If
        End If

        Return textureType
    End Function

    ''' <summary>
    ''' True when the name ends with any listed suffix, compared without regard to case under
    ''' invariant culture.
    ''' </summary>
    Private Shared Function EndsWith(name As String, ParamArray suffixes As String()) As Boolean
        Return suffixes.Any(Function(x) name.EndsWith(x, StringComparison.InvariantCultureIgnoreCase))
    End Function

End Class
End Namespace
