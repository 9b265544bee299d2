' Decides whether kDOP node data uses the legacy Int32 form, based on file version and game id,
' and marks several game ids unsupported. UseLegacyInt32 starts True from its initializer, and the
' version test clears it outside 209 through 467. So version 300 keeps the flag and version 500
' loses it.
Namespace PackageProfiles.Meshes

    Public Class FkDOPNodeProfile
        Inherits ProfileBase
        Implements IFkDOPNodeProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FkDOPNode")
            If profile.FileVersion < 209 OrElse profile.FileVersion >= 468 Then _UseLegacyInt32 = False
            IsSupported = False
            Select Case profile.GameId
                Case GameId.Enslaved_V673_L2
                    IsSupported = False
                Case GameId.DCUniverse_V648_6405
                    IsSupported = False
                Case GameId.Frontlines_V433_L52,
                         GameId.Frontlines_V576_L100
                    IsSupported = False
                Case GameId.MOHA_V421_L11
                    IsSupported = False
                ' This group forces the legacy form back on at any version, undoing the version
                ' test.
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

        Public ReadOnly Property UseLegacyInt32 As Boolean = True Implements IFkDOPNodeProfile.UseLegacyInt32

        ''' <summary>
        ''' Two profiles are equal exactly when their UseLegacyInt32 values match; an argument of an
        ''' unrelated type throws on the cast.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFkDOPNodeProfile = DirectCast(other, IFkDOPNodeProfile)
            If p.UseLegacyInt32 <> Me.UseLegacyInt32 Then Return False
            Return True
        End Function
    End Class
End Namespace
