' Platform and per-format PS3 encoding switches for textures; unlike the other profiles it does
' not inherit IProfile.
Imports UPK.Utils.GameProfiles

Namespace PackageProfiles
Public Interface ITextureEncodingProfile

    ReadOnly Property Platform As Platforms
    ReadOnly Property IsPS3_G8_Endcoded As Boolean
    ReadOnly Property IsPS3_A8R8G8B8_Endcoded As Boolean
    ReadOnly Property IsPS3_V8U8_Endcoded As Boolean

End Interface
End Namespace
