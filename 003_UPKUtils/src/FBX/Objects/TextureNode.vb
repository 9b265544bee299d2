Namespace FBX.Objects
    ''' <summary>
    ''' File texture object for a written bitmap. Its Media entry names the VideoNode made from the
    ''' same file, so both get the file name without extension as their name.
    ''' </summary>
    Public Class TextureNode
        Inherits NodeRecord

        Public Sub New(textureId As Long, texture As System.IO.FileInfo)
            MyBase.New("Texture")

            Dim textureName As String = System.IO.Path.GetFileNameWithoutExtension(texture.Name)

            AddInt64(textureId)
            AddString(textureName, "Texture")
            AddString("")

            AddNode(Create("Type").AddString("TextureVideoClip"))
            AddNode(Create("Version").AddInt32(202))
            AddNode(Create("TextureName").AddString(textureName, "Texture"))

            Dim props70 = New NodeRecord("Properties70")
            props70.AddNode(Create("P").AddStrings("CurrentTextureBlendMode", "enum", "", "").AddInt32(0))
            props70.AddNode(Create("P").AddStrings("UseMaterial", "bool", "", "").AddInt32(1))
            AddNode(props70)

            AddNode(Create("Media").AddString(textureName, "Video"))
            AddNode(Create("FileName").AddString(texture.FullName))
            AddNode(Create("RelativeFilename").AddString(texture.Name))
            AddNode(Create("ModelUVTranslation").AddDoubles({0, 0}))
            AddNode(Create("ModelUVScaling").AddDoubles({1, 1}))
            AddNode(Create("Texture_Alpha_Source").AddString("None"))
            AddNode(Create("Cropping").AddInt32(0).AddInt32(0).AddInt32(0).AddInt32(0))
        End Sub

    End Class
End Namespace
