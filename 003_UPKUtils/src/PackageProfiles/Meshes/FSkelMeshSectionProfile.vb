' Decides, per package profile, which optional or resized fields a skeletal mesh section record
' has and whether its layout is readable. Version thresholds run first to give a baseline. The
' GameId switch then may force individual flags either way and sets support. Last, a FileVersion
' floor of 215 overrides support for every game. Consumers read the four flags through read-only
' properties, and ArePropertiesEqual treats two profiles as equal when all four flags match.
Namespace PackageProfiles.Meshes
    ''' <summary>
    ''' Properties that would otherwise require version checks
    ''' </summary>
    Public Class FSkelMeshSectionProfile
        Inherits ProfileBase
        Implements IFSkelMeshSectionProfile

        ''' <summary>
        ''' Each flag is written only in the constructor and exposed through the matching read-only
        ''' property. It is False unless a threshold or a game case sets it.
        ''' </summary>
        Private _HasNumTrianglesUInt16 As Boolean
        Private _HasUnknownByte As Boolean
        Private _HasByteFlagAfterUnknownByte As Boolean
        Private _HasUnknownIntFlag As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSkelMeshSection")
            ' Baseline example: FileVersion 700 gives an unknown byte and a 16-bit triangle count.
            ' FileVersion 806 and above keeps the byte but drops the 16-bit count.
            If profile.FileVersion >= 599 Then
                _HasUnknownByte = True
            End If
            If profile.FileVersion < 806 Then
                _HasNumTrianglesUInt16 = True
            End If

            IsSupported = False 'default

            Select Case profile.GameId
                ' The extra flag byte is set independently of HasUnknownByte, which for these ids
                ' still comes only from the 599 threshold.
                Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                    'Use SKMeshSectionLarge for these games (if structure is 48 bytes for each element)
                    _HasByteFlagAfterUnknownByte = True

                    IsSupported = True

                Case GameId.Murdered_V860_L93
                    'Use SKMeshSection_SoulsInside for these games 
                    'Is SKMeshSectionLarge (if list sizes are 48 bytes)
                    IsSupported = False

                ' Forces the 16-bit triangle count back on, where the threshold alone would have
                ' turned it off for a FileVersion of 806 or more.
                Case GameId.Batman3_V806_L103,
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
                    _HasNumTrianglesUInt16 = True

                    IsSupported = True

                Case GameId.Batman3Gangland_V806_L102
                    'These games have the extra _HasNumTrianglesUInt16 bool
                    _HasNumTrianglesUInt16 = True

                    IsSupported = True

                ' The reverse override: the 16-bit count is cleared even when FileVersion is below
                ' 806 and the baseline set it.
                Case GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                     GameId.MortalKombat11_v769L157
                    'Modified FSkelMeshSection
                    _HasNumTrianglesUInt16 = False

                    IsSupported = True

                Case GameId.MagnaCarta_V446_L25
                    'FSkelMeshSectionProxy
                    IsSupported = False

                Case GameId.GoWU_V835_L56
                    IsSupported = False

                Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194,
                         GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171,
                         GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
                    'Export compression and other changes
                    IsSupported = False

                Case GameId.RememberMe_V832_L21,
                         GameId.RememberMe_V893_L21
                    'Export compression and major changes
                    IsSupported = False


                Case GameId.LostPlanet3_V860_L97,
                         GameId.LostPlanet3_V860_L98
                    'Major export and flag changes 
                    IsSupported = False


                ' This is the only case that sets the extra int flag; the other three flags follow
                ' the version baseline.
                Case GameId.XcomB_Declassified_V849_L32795
                    'Extra unknown int
                    _HasUnknownIntFlag = True
                    IsSupported = True


                ' Both baseline flags are overridden for this id: the unknown byte is removed
                ' whatever FileVersion is, and the 16-bit count is forced on.
                Case GameId.Transformers_V846_L181_OverrideV566
                    _HasUnknownByte = False
                    _HasNumTrianglesUInt16 = True

                    IsSupported = True


                Case Else
                    IsSupported = True

            End Select


            'Unsupported versions
            'Export compression and other changes
            If profile.FileVersion < 215 Then
                IsSupported = False
                SetUnsupportedProfileMessageVersionRange(0, 214)
            End If

        End Sub

        Public ReadOnly Property HasNumTrianglesUInt16 As Boolean Implements IFSkelMeshSectionProfile.HasNumTrianglesUInt16
            Get
                Return _HasNumTrianglesUInt16
            End Get
        End Property

        Public ReadOnly Property HasUnknownByte As Boolean Implements IFSkelMeshSectionProfile.HasUnknownByte
            Get
                Return _HasUnknownByte
            End Get
        End Property

        Public ReadOnly Property HasByteFlagAfterUnknownByte As Boolean Implements IFSkelMeshSectionProfile.HasByteFlagAfterUnknownByte
            Get
                Return _HasByteFlagAfterUnknownByte
            End Get
        End Property

        Public ReadOnly Property HasUnknownIntFlag As Boolean Implements IFSkelMeshSectionProfile.HasUnknownIntFlag
            Get
                Return _HasUnknownIntFlag
            End Get
        End Property

        ''' <summary>
        ''' Stops at the first differing flag, and IsSupported plays no part. DirectCast throws
        ''' InvalidCastException if other does not implement IFSkelMeshSectionProfile.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p = DirectCast(other, IFSkelMeshSectionProfile)

            If p.HasNumTrianglesUInt16 <> HasNumTrianglesUInt16 Then
                Return False
            ElseIf p.HasUnknownByte <> HasUnknownByte Then
                Return False
            ElseIf p.HasByteFlagAfterUnknownByte <> HasByteFlagAfterUnknownByte Then
                Return False
            ElseIf p.HasUnknownIntFlag <> HasUnknownIntFlag Then
                Return False
            End If

            Return True
        End Function

    End Class

End Namespace
