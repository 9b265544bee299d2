' Sets how a skinned index buffer is read: whether an extra Int32 and an item-size byte are
' present, whether 16-bit indices and forced 32-bit indices apply, and whether four extra Int32
' values follow a zero item size. Version 806 and above turns on the first two flags, and game
' cases then adjust them. A final version check runs after the Select, so it overrides any game
' case. ArePropertiesEqual compares all five flags.
Namespace PackageProfiles.Meshes

    Public Class FSkelIndexBufferProfile
        Inherits ProfileBase
        Implements IFSkelIndexBufferProfile


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSkelIndexBuffer")
            ' For example, a version 900 package with an unlisted game id gets both flags True,
            ' while version 500 gets both False.
            If profile.FileVersion >= 806 Then
                _HasUnknownInt32 = True
                _HasItemSizeByte = True
            End If
            IsSupported = False
            Select Case profile.GameId
                ' This group and the single id in the next case receive identical settings: the
                ' extra Int32 is forced on and the item-size byte is turned off, whatever their
                ' version.
                Case GameId.Batman2ArkhamCity_V805_L101,
                        GameId.Batman2ArkhamCity_V805_L102,
                        GameId.Batman3_V806_L103,
                        GameId.Batman3ArkhamOriginsPS3_V806_L137,
                        GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124,
                        GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125,
                        GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127,
                        GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135,
                        GameId.Batman3_V806_L138,
                        GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103,
                        GameId.Batman3_V807_L137,
                        GameId.Batman3ArkhamOrigins_V807_L138,
                         GameId.Batman3ArkhamOriginsOnline_V807_L104
                    _HasUnknownInt32 = True
                    _HasItemSizeByte = False
                    IsSupported = True
                Case GameId.Batman3Gangland_V806_L102
                    _HasUnknownInt32 = True
                    _HasItemSizeByte = False
                    IsSupported = True
                ' These ids read neither header value, and both index-width flags are set
                ' together.
                Case GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157
                    _HasUnknownInt32 = False
                    _HasItemSizeByte = False
                    _HasIndices16 = True
                    _ForceEnableIndices32 = True
                    IsSupported = True
                ' Only the conditional four-Int32 flag is added here; the two version-derived
                ' flags keep their computed values.
                Case GameId.DmC_V845_L4
                    _Has4UnknownInt32IfItemSizeEqualsZero = True
                    IsSupported = True
                Case GameId.Transformers_V846_L181_OverrideV566
                    _HasUnknownInt32 = False
                    _HasItemSizeByte = False
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
            ' This check sits after the Select so that a game case setting IsSupported True cannot
            ' keep a pre-297 package supported. The range passed, 0 through 296, is exactly the
            ' set of versions this test catches.
            If profile.FileVersion < 297 Then
                IsSupported = False
                SetUnsupportedProfileMessageVersionRange(0, 296)
            End If
        End Sub

        Public ReadOnly Property HasUnknownInt32 As Boolean Implements IFSkelIndexBufferProfile.HasUnknownInt32

        Public ReadOnly Property HasItemSizeByte As Boolean Implements IFSkelIndexBufferProfile.HasItemSizeByte

        Public ReadOnly Property HasIndices16 As Boolean Implements IFSkelIndexBufferProfile.HasIndices16

        Public ReadOnly Property ForceEnableIndices32 As Boolean Implements IFSkelIndexBufferProfile.ForceEnableIndices32

        Public ReadOnly Property Has4UnknownInt32IfItemSizeEqualsZero As Boolean Implements IFSkelIndexBufferProfile.Has4UnknownInt32IfItemSizeEqualsZero

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFSkelIndexBufferProfile = DirectCast(other, IFSkelIndexBufferProfile)
            If p.HasUnknownInt32 <> Me.HasUnknownInt32 Then Return False
            If p.HasItemSizeByte <> Me.HasItemSizeByte Then Return False
            If p.HasIndices16 <> Me.HasIndices16 Then Return False
            If p.ForceEnableIndices32 <> Me.ForceEnableIndices32 Then Return False
            If p.Has4UnknownInt32IfItemSizeEqualsZero <> Me.Has4UnknownInt32IfItemSizeEqualsZero Then Return False
            Return True
        End Function
    End Class
End Namespace
