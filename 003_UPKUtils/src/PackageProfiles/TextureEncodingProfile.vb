' Works out from a package's game id whether PS3 G8, A8R8G8B8 and V8U8 texture data is treated as
' encoded, and keeps the package platform alongside. The values are fixed once constructed and are
' read through ITextureEncodingProfile.
Namespace PackageProfiles
    Public Class TextureEncodingProfile
        Implements ITextureEncodingProfile

        ''' <summary>
        ''' Leaves all three flags False and the platform at its default; only CreateDefaultPC uses
        ''' it, and it sets the platform afterwards.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Sub New(profile As PackageProfileId)
            Me._Platform = profile.Platform
            ' For the four game ids listed, all three flags end up False, G8 through its default
            ' value; any other id sets all three True.
            Select Case profile.GameId
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_V8U8_Endcoded = False
                Case GameId.MK_Injustice_V573_L49
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_V8U8_Endcoded = False
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_V8U8_Endcoded = False
                Case GameId.TomClancyR6Vegas2_V241_L71
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_A8R8G8B8_Endcoded = False
                    _IsPS3_V8U8_Endcoded = False
                Case Else
                    _IsPS3_G8_Endcoded = True
                    _IsPS3_A8R8G8B8_Endcoded = True
                    _IsPS3_V8U8_Endcoded = True
            End Select
        End Sub

        Public ReadOnly Property Platform As GameProfiles.Platforms Implements ITextureEncodingProfile.Platform
            Get
                Return Me._Platform
            End Get
        End Property
        Private _Platform As GameProfiles.Platforms
        Public ReadOnly Property IsPS3_G8_Endcoded As Boolean Implements ITextureEncodingProfile.IsPS3_G8_Endcoded
        Public ReadOnly Property IsPS3_A8R8G8B8_Endcoded As Boolean Implements ITextureEncodingProfile.IsPS3_A8R8G8B8_Endcoded
        Public ReadOnly Property IsPS3_V8U8_Endcoded As Boolean Implements ITextureEncodingProfile.IsPS3_V8U8_Endcoded

        ''' <summary>
        ''' No game id is given, so no flag is set: a default PC profile reports False for every
        ''' encoding flag.
        ''' </summary>
        Public Shared Function CreateDefaultPC() As TextureEncodingProfile
            Return New TextureEncodingProfile() With {._Platform = GameProfiles.Platforms.PC}
        End Function


    End Class
End Namespace
