' Declares a texture file cache as external storage, flagged when it belongs to the main game.
Namespace ExternalStorages.TextureFileCaches
    Public Interface ITFC
        Inherits IExternalStorage

#Region "Properties"
        ReadOnly Property IsMainGame As Boolean
#End Region

    End Interface
End Namespace
