Namespace FBX.Objects
    ''' <summary>
    ''' Video clip object holding the path of a written bitmap; the TextureNode of the same file
    ''' refers to it by name.
    ''' </summary>
    Public Class VideoNode
        Inherits NodeRecord

        Public Sub New(videoId As Long, texture As System.IO.FileInfo)
            MyBase.New("Video")

            Dim videoName As String = System.IO.Path.GetFileNameWithoutExtension(texture.Name)

            AddInt64(videoId)
            AddString(videoName, "Video")
            AddString("Clip")

            AddNode(Create("Type").AddString("Clip"))

            Dim props70 = New NodeRecord("Properties70")
            props70.AddNode(Create("P").AddStrings("Path", "KString", "XRefUrl", "", texture.FullName))
            AddNode(props70)

            AddNode(Create("UseMipMap").AddInt32(0))
            AddNode(Create("Filename").AddString(texture.FullName))
            AddNode(Create("RelativeFilename").AddString(texture.Name))
        End Sub

    End Class
End Namespace
