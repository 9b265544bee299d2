' Works out the bone record layout and support status from the file version and game id. A version
' rule sets HasUnknownInt32 first. The Select then either rejects a game, clears that flag for one
' group, or switches a second group to a position-first layout without flags or a child count.
' Property initializers set HasNumChildren and HasFlags to True and HasBonePosFirst to False
' before the constructor body runs, so only assignments in the body change them.
Namespace PackageProfiles.Meshes

    Public Class FMeshBoneProfile
        Inherits ProfileBase
        Implements IFMeshBoneProfile


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FMeshBone")
            ' For example, a version 600 package whose game id falls to Case Else reads
            ' HasUnknownInt32 True, while one at version 500 reads False.
            If profile.FileVersion >= 515 Then _HasUnknownInt32 = True
            ' Every branch assigns IsSupported, so its final value comes only from the Select; two
            ' game ids end unsupported.
            IsSupported = False
            Select Case profile.GameId
                Case GameId.ArmyOf2_V483_L4317
                    IsSupported = False
                Case GameId.Transformers_V511_L39,
                        GameId.Transformers_V511_L144,
                        GameId.Transformers_V511_L145,
                        GameId.Transformers_V537_L174,
                        GameId.Transformers_V846_L181_OverrideV566
                    ' The version rule above may have set the extra Int32; this group clears it at
                    ' any version.
                    _HasUnknownInt32 = False
                    IsSupported = True
                Case GameId.GoWU_V835_L56
                    IsSupported = False
                Case GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103,
                         GameId.Batman3_V807_L137,
                         GameId.Batman3ArkhamOrigins_V807_L138,
                         GameId.Batman3ArkhamOriginsOnline_V807_L104,
                         GameId.Batman3Gangland_V806_L102,
                         GameId.Batman4ArkhamKnight_V863_L32995,
                         GameId.Batman3_V806_L103,
                         GameId.Batman3ArkhamOriginsPS3_V806_L137,
                         GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124,
                         GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125,
                         GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127,
                         GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135,
                         GameId.Batman2ArkhamCity_V805_L101,
                         GameId.Batman2ArkhamCity_V805_L102,
                         GameId.Batman3_V806_L138
                    ' This group keeps whatever HasUnknownInt32 the version rule gave it and
                    ' changes only the three layout flags.
                    _HasFlags = False
                    _HasNumChildren = False
                    _HasBonePosFirst = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasUnknownInt32 As Boolean Implements IFMeshBoneProfile.HasUnknownInt32

        Public ReadOnly Property HasNumChildren As Boolean = True Implements IFMeshBoneProfile.HasNumChildren

        Public ReadOnly Property HasFlags As Boolean = True Implements IFMeshBoneProfile.HasFlags

        ''' <summary>
        ''' Batman Trilogy games
        ''' </summary>
        Public ReadOnly Property HasBonePosFirst As Boolean = False Implements IFMeshBoneProfile.HasBonePosFirst


        ''' <summary>
        ''' Compares all four flags and returns False at the first difference; a profile of another
        ''' type makes DirectCast throw InvalidCastException.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFMeshBoneProfile = DirectCast(other, IFMeshBoneProfile)
            If p.HasUnknownInt32 <> Me.HasUnknownInt32 Then Return False
            If p.HasNumChildren <> Me.HasNumChildren Then Return False
            If p.HasFlags <> Me.HasFlags Then Return False
            If p.HasBonePosFirst <> Me.HasBonePosFirst Then Return False
            Return True
        End Function
    End Class
End Namespace
