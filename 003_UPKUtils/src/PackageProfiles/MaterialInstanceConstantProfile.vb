' Decides by game id whether MaterialInstanceConstant data is supported for a profile, and carries
' no layout values. Unlike the other profiles, its Case Else sets IsSupported to False, so only
' the listed Dishonored, Batman and Borderlands2 ids are supported.
Namespace PackageProfiles
    Public Class MaterialInstanceConstantProfile
        Inherits ProfileBase
        Implements IMaterialInstanceConstantProfile

#Region "Properties"

#End Region
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "MaterialInstanceConstant")
            IsSupported = False

            Select Case profile.GameId
                Case GameId.Dishonored_V801_L30,
                    GameId.DishonoredPS4_V804_L42 ' L17
                    IsSupported = True
                Case GameId.Batman3ArkhamOriginsPS3_V806_L137,
                    GameId.Batman3ArkhamOrigins_V807_L138
                    IsSupported = True
                Case GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103,
                    GameId.Batman3ArkhamOriginsOnline_V807_L104
                    IsSupported = True
                Case GameId.Batman2ArkhamCity_V805_L101,
                    GameId.Batman2ArkhamCity_V805_L102,
                    GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124,
                    GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125,
                    GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127,
                    GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135,
                    GameId.Batman3Gangland_V806_L102
                    IsSupported = True
                Case GameId.Borderlands2_V832_L46,
                    GameId.Borderlands2VR_V895_L46_OverrideV832
                    IsSupported = True
                Case Else
                    IsSupported = False
            End Select
        End Sub

        ''' <summary>
        ''' Returns True for any two profiles, since there are no values to compare. The conversion
        ''' still runs first, so an argument that does not implement
        ''' IMaterialInstanceConstantProfile throws InvalidCastException before True is returned.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim typedOther As IMaterialInstanceConstantProfile = other
            Return True
        End Function
    End Class
End Namespace
