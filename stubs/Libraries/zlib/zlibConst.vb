' Small replacement for ComponentAce.Compression.Libs.zlib (zlib.net), which no registry serves; members = only those the project calls.
Namespace ComponentAce.Compression.Libs.zlib
    Public NotInheritable Class zlibConst
        Public Const Z_DEFAULT_COMPRESSION As Integer = -1
    End Class
End Namespace
