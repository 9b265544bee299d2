' Decides whether kDOP triangle data uses the legacy Int32 form, and rejects a few game ids.
' UseLegacyInt32 defaults to False and is set only for versions 209 through 467. The node profile
' reaches the same range from the opposite default. Version 208 stays False and version 467
' becomes True.
Namespace PackageProfiles.Meshes
    Public Class FkDOPTriangleProfile
        Inherits ProfileBase
        Implements IFkDOPTriangleProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FkDOPTriangle")
            If profile.FileVersion >= 209 AndAlso profile.FileVersion < 468 Then _UseLegacyInt32 = True
            IsSupported = False
            Select Case profile.GameId
                Case GameId.Fury_V407_L26,
                         GameId.Fury_V407_L36
                    IsSupported = False
                Case GameId.Frontlines_V433_L52,
                         GameId.Frontlines_V576_L100
                    IsSupported = False
                Case GameId.MOHA_V421_L11
                    IsSupported = False
                ' Forces the legacy form on at any version for this group, including versions
                ' outside 209 through 467.
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30,
                        GameId.MK_MortalKombatKompleteEdition_V472_L46,
                        GameId.MK_Injustice_V573_L49,
                        GameId.MK_MortalKombatX_V677_L157,
                        GameId.Injustice2_V732_L157,
                        GameId.MortalKombat11_v769L157
                    _UseLegacyInt32 = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property UseLegacyInt32 As Boolean Implements IFkDOPTriangleProfile.UseLegacyInt32

        ''' <summary>
        ''' Equal exactly when both UseLegacyInt32 values match; other must be an
        ''' FkDOPTriangleProfile or DirectCast throws InvalidCastException.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As FkDOPTriangleProfile = DirectCast(other, FkDOPTriangleProfile)
            If p.UseLegacyInt32 <> Me.UseLegacyInt32 Then Return False
            Return True
        End Function
    End Class
End Namespace
