' Identifies which engine variant a package belongs to by mapping its header file version and
' licensee version to a GameId. The constructor resolves the GameId first, takes byte order from
' the platform, and then flags membership in a fixed set of GameIds. All of this is done once, and
' the results are kept in read-only fields. Callers then read the stored values through the
' properties, and a pair of versions with no match resolves to GameId.Generic.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO

Namespace PackageProfiles
''' <summary>
''' Immutable value holder: every field is ReadOnly and assigned only in the constructor, so a
''' profile cannot change after creation and can be shared freely between readers.
''' </summary>
Public Class PackageProfileId

  Private ReadOnly _fileVersion As UShort
  Private ReadOnly _licenseeVersion As UShort
  Private ReadOnly _endianness As Endianness
  ''' <summary>
  ''' Derived purely from the two version numbers; the platform plays no part in choosing it.
  ''' </summary>
  Private ReadOnly _gameId As GameId
  Private ReadOnly _isMidwayEngine As Boolean
  Private ReadOnly _platform As Platforms

  ''' <summary>
  ''' Any UShort pair is accepted without validation; an unrecognised pair is not an error and
  ''' simply yields GameId.Generic with IsMidwayEngine False.
  ''' </summary>
  Sub New(fileVersion As UShort, licenseeVersion As UShort, platform As Platforms)
    _fileVersion = fileVersion
    _licenseeVersion = licenseeVersion
    ' Must run before the IsMidwayEngine calculation below, which reads _gameId; swapping the
    ' order would test the field's default value instead of the resolved id.
    _gameId = GetGameId(fileVersion, licenseeVersion)
    _platform = platform
    ' Byte order comes only from the platform via PlatformFeatures.GetEndianness, so the same file
    ' and licensee versions on two platforms can differ in Endianness but not in GameId.
    _endianness = PlatformFeatures.GetEndianness(platform)
    ' Builds a GameId array and tests membership with LINQ Contains, once per instance. Eleven ids
    ' are listed and Generic is not among them, so any unrecognised version pair gives False.
    ' Adding an id to this set only has an effect if GetGameId can actually return it.
    _isMidwayEngine = {
      GameId.A51_V377_L25,
      GameId.Wheelman_V390_L32,
      GameId.MK_MortalKombatVsDCUniverse_V402_L30,
      GameId.MK_MortalKombatKompleteEdition_V472_L46,
      GameId.MK_Injustice_V573_L49,
      GameId.Injustice2_V732_L157,
      GameId.MortalKombat11_v769L157,
      GameId.MK_MortalKombatX_V677_L157,
      GameId.Strangle_V375_L25,
      GameId.TNAImpact_V380_L35,
      GameId.WWEAllStars_V398_L37
    }.Contains(_gameId)
  End Sub

  ''' <summary>
  ''' Cached at construction, so reading it costs nothing and the answer never changes for this
  ''' instance.
  ''' </summary>
  Public ReadOnly Property IsMidwayEngine As Boolean
    Get
      Return _isMidwayEngine
    End Get
  End Property

  Public ReadOnly Property FileVersion As UShort
    Get
      Return _fileVersion
    End Get
  End Property

  Public ReadOnly Property LicenseeVersion As UShort
    Get
      Return _licenseeVersion
    End Get
  End Property

  Public ReadOnly Property Endianness As Endianness
    Get
      Return _endianness
    End Get
  End Property

  Public ReadOnly Property Platform As Platforms
    Get
      Return _platform
    End Get
  End Property

  Public ReadOnly Property GameId As GameId
    Get
      Return _gameId
    End Get
  End Property

  Public Shared Function CreateDishonoredPC() As PackageProfileId
    ' The pair 801/30 hits Case 801 in GetGameId and resolves to its V801_L30 member rather than
    ' Generic, while Platforms.PC fixes the byte order through PlatformFeatures.
    Return New PackageProfileId(801, 30, Platforms.PC)
  End Function

  Public Overrides Function ToString() As String
    ' Formats only the two version numbers, for example "801.30"; platform, endianness and GameId
    ' are left out, so profiles that differ only in platform print identically.
    Return $"{_fileVersion}.{_licenseeVersion}"
  End Function

  ''' <summary>
  ''' Resolves the id with a two-level lookup: Select Case on the file version picks a group, then
  ''' If tests inside it compare the licensee version. The first matching test returns at once, so
  ''' within a group the order of the tests decides overlaps. If no test in the group matches,
  ''' control leaves the Select and reaches the Generic fallback at the end. For example, 496/30
  ''' enters Case 496, fails all three tests and returns Generic. The method reads no instance
  ''' state, so calling it from the constructor is sound.
  ''' </summary>
  Private Function GetGameId(fileVersion As UShort, licenseeVersion As UShort) As GameId
    ' Each Case handles exactly one file version, so adding a new pair under an existing file
    ' version means adding an If to that Case, not a second Case with the same value.
    Select Case fileVersion
      Case 120
        If licenseeVersion = 51 Then Return GameId.RiseOfTheTombRaider_v120_L51
      Case 241
        If licenseeVersion = 71 Then Return GameId.TomClancyR6Vegas2_V241_L71
      Case 329
        If licenseeVersion = 0 Then Return GameId.TomClancyEndWar_V329_L0
      Case 375
        If licenseeVersion = 25 Then Return GameId.Strangle_V375_L25
      Case 377
        If licenseeVersion = 25 Then Return GameId.A51_V377_L25
      Case 380
        If licenseeVersion = 35 Then Return GameId.TNAImpact_V380_L35
      Case 390
        If licenseeVersion = 32 Then Return GameId.Wheelman_V390_L32
      Case 391
        If licenseeVersion = 92 Then Return GameId.MassEffect_V391_L92
      Case 393
        ' Two licensee values under one file version map to two distinct members, so a licensee
        ' version of 47 here falls through to Generic.
        If licenseeVersion = 46 Then Return GameId.Turok_V393_L46
        If licenseeVersion = 58 Then Return GameId.Turok_V393_L58
      Case 398
        If licenseeVersion = 37 Then Return GameId.WWEAllStars_V398_L37
      Case 402
        If licenseeVersion = 10 Then Return GameId.Huxley_V402_L10
        If licenseeVersion = 30 Then Return GameId.MK_MortalKombatVsDCUniverse_V402_L30
      Case 407
        If licenseeVersion = 26 Then Return GameId.Fury_V407_L26
        If licenseeVersion = 36 Then Return GameId.Fury_V407_L36
      Case 421
        If licenseeVersion = 11 Then Return GameId.MOHA_V421_L11
      Case 433
        If licenseeVersion = 52 Then Return GameId.Frontlines_V433_L52
      Case 435
        If licenseeVersion = 0 Then Return GameId.Undertow_V435_L0
      Case 445
        If licenseeVersion = 79 Then Return GameId.ArmyOf2_V445_L79
      Case 446
        If licenseeVersion = 25 Then Return GameId.MagnaCarta_V446_L25
      Case 451
        If licenseeVersion = 52 Then Return GameId.AVA_V451_L52
        If licenseeVersion = 53 Then Return GameId.AVA_V451_L53
      Case 455
        If licenseeVersion = 90 Then Return GameId.DestroyAllHumans_V455_L90
      Case 462
        If licenseeVersion = 0 Then Return GameId.HourOfVictory_V462_L0
      Case 472
        If licenseeVersion = 46 Then Return GameId.MK_MortalKombatKompleteEdition_V472_L46
      Case 482
        If licenseeVersion = 22 Then Return GameId.ArmyOf2_V482_L22
      Case 483
        If licenseeVersion = 4317 Then Return GameId.ArmyOf2_V483_L4317
      Case 490
        If licenseeVersion = 9 Then Return GameId.GearsOfWar_V490_L9
      Case 491
        If licenseeVersion = 1008 Then Return GameId.MassEffect_V491_L1008
        ' The exact match on 1008 is tested before the inclusive range 13–16, though the two
        ' cannot overlap; 491/15, for instance, returns the shared L13_16 member.
        If licenseeVersion >= 13 AndAlso licenseeVersion <= 16 Then Return GameId.Huxley_V491_L13_16
      Case 496
        If licenseeVersion = 16 Then Return GameId.Huxley_V496_L16
        ' The range is inclusive at both ends, so 21 returns here. Because of that, the next test
        ' only returns for 22 and 23, and 16 was already taken by the line above.
        If licenseeVersion >= 17 AndAlso licenseeVersion <= 21 Then Return GameId.Huxley_V496_L17_21
        If licenseeVersion >= 21 AndAlso licenseeVersion <= 23 Then Return GameId.Huxley_V496_L22_23
      Case 507
        If licenseeVersion = 11 Then Return GameId.TLR_V507_L11
      Case 511
        If licenseeVersion = 145 Then Return GameId.Transformers_V511_L145
        If licenseeVersion = 144 Then Return GameId.Transformers_V511_L144
        If licenseeVersion = 364 Then Return GameId.TurningPoint_V511_L364
      Case 512
        If licenseeVersion = 0 Then Return GameId.UT3_V512_L0
        If licenseeVersion = 35 Then Return GameId.BIA_V512_L35
        If licenseeVersion = 130 Then Return GameId.MassEffect2_V512_L130
      Case 531
        If licenseeVersion = 0 Then Return GameId.LeisureSuitLarry_V531_L0
      Case 536
        If licenseeVersion = 43 Then Return GameId.MirrorsEdge_V536_L43
      Case 537
        If licenseeVersion = 174 Then Return GameId.Transformers_V537_L174
      Case 538
        If licenseeVersion = 73 Then Return GameId.FiftyCent_V538_L73
      Case 539
        If licenseeVersion = 47 Then Return GameId.KaraTeka_V539_L47
        If licenseeVersion = 90 Then Return GameId.DestroyAllHumans_V539_L90
        If licenseeVersion = 91 Then Return GameId.AlphaProtocol_V539_L91
      Case 547
        If licenseeVersion = 4 Then Return GameId.Planet51_V547_L4
        If licenseeVersion = 31 Then Return GameId.APB_V547_L31
        If licenseeVersion = 32 Then Return GameId.APB_V547_L32
      Case 567
        If licenseeVersion = 39 Then Return GameId.Legendary_V567_L39
      Case 568
        If licenseeVersion = 101 Then Return GameId.XMenWolverine_V568_L101
      Case 573
        If licenseeVersion = 49 Then Return GameId.MK_Injustice_V573_L49
      Case 574
        ' Licensee versions 9 and 10 both return the same combined member, so callers cannot tell
        ' them apart from the GameId alone.
        If licenseeVersion = 9 Then Return GameId.Tera_V574_L9_10
        If licenseeVersion = 10 Then Return GameId.Tera_V574_L9_10
      Case 576
        If licenseeVersion = 5 Then Return GameId.CrimeCraft_V576_L5
        If licenseeVersion = 21 Then Return GameId.Batman_V576_L21
        If licenseeVersion = 61 Then Return GameId.DarkVoid_V576_L61
        If licenseeVersion = 66 Then Return GameId.DarkVoid_V576_L66
        If licenseeVersion = 100 Then Return GameId.Frontlines_V576_L100
      Case 581
        If licenseeVersion = 58 Then Return GameId.MOH2010_V581_L58
      Case 584
        If licenseeVersion = 3 Then Return GameId.Saw_V584_L3
        If licenseeVersion = 57 Then Return GameId.Borderlands_V584_L57
        If licenseeVersion = 58 Then Return GameId.Borderlands_V584_L58
        If licenseeVersion = 126 Then Return GameId.Singularity_V584_L126
      Case 594
        ' The mapping here depends only on 594/58; despite the member's suffix, this method never
        ' rewrites the file version it was given.
        If licenseeVersion = 58 Then Return GameId.BorderlandsGOTY_V594_L58_OverrideV584
      Case 595
        If licenseeVersion = 58 Then Return GameId.Borderlands_V595_L58
      Case 610
        If licenseeVersion = 13 Then Return GameId.Tera_V610_L13_14
        If licenseeVersion = 14 Then Return GameId.Tera_V610_L13_14
      Case 628
        If licenseeVersion = 0 Then Return GameId.MondayNightCombat_V628_L0
      Case 631
        If licenseeVersion = 0 Then Return GameId.MondayNightCombat_V631_L0
      Case 636
        If licenseeVersion = 51 Then Return GameId.LostPlanet3_V636_L51
      Case 638
        If licenseeVersion = 0 Then Return GameId.MondayNightCombat_V638_L0
      Case 648
        If licenseeVersion = 3 Then Return GameId.TronEvolution_V648_L3
        If licenseeVersion = 6405 Then Return GameId.DCUniverse_V648_6405
      Case 673
        If licenseeVersion = 2 Then Return GameId.Enslaved_V673_L2
      Case 677
        If licenseeVersion = 157 Then Return GameId.MK_MortalKombatX_V677_L157
      Case 678
        ' UShort spans 0–65535, so large licensee values such as 32771 fit without overflow,
        ' whereas a signed 16-bit type could not hold them.
        If licenseeVersion = 32771 Then Return GameId.MortalOnline_V678_L32771
      Case 684
        If licenseeVersion = 153 Then Return GameId.MassEffect1_V684_L153
        If licenseeVersion = 171 Then Return GameId.MassEffectLE1_V684_L171
        If licenseeVersion = 168 Then Return GameId.MassEffectLE2_V684_L168
        If licenseeVersion = 185 Then Return GameId.MassEffect3_V684_L185
        If licenseeVersion = 194 Then Return GameId.MassEffect3_V684_L194
      Case 685
        If licenseeVersion = 205 Then Return GameId.MassEffectLE3_V685_L205
      Case 690
        If licenseeVersion = 0 Then Return GameId.AliceMadnessReturs_V690_L0
      Case 706
        If licenseeVersion = 28 Then Return GameId.ShadowsDamned_V706_L28
      Case 708
        If licenseeVersion = 35 Then Return GameId.Dust514_V708_L35
      Case 709
        If licenseeVersion = 0 Then Return GameId.HuntedDemonForge_V709_L0
      Case 721
        If licenseeVersion = 148 Then Return GameId.Thief4_V721_L148
      Case 727
        If licenseeVersion = 75 Then Return GameId.Bioshock3_V727_L75
        If licenseeVersion = 78 Then Return GameId.Bioshock3_V727_L78
      Case 732
        If licenseeVersion = 157 Then Return GameId.Injustice2_V732_L157
      Case 737
        If licenseeVersion = 22 Then Return GameId.SpecOps_V737_L22
      Case 740
        If licenseeVersion = 26 Then Return GameId.SpecOps_V740_L26
      Case 742
        If licenseeVersion = 29 Then Return GameId.Bulletstorm_V742_L29
      Case 769
        If licenseeVersion = 157 Then Return GameId.MortalKombat11_v769L157
      Case 787
        If licenseeVersion = 47 Then Return GameId.AliensCM_V787_L47
      Case 801
        If licenseeVersion = 30 Then Return GameId.Dishonored_V801_L30
      Case 804
        If licenseeVersion = 42 Then Return GameId.DishonoredPS4_V804_L42
      Case 805
        If licenseeVersion = 101 Then Return GameId.Batman2ArkhamCity_V805_L101
        If licenseeVersion = 102 Then Return GameId.Batman2ArkhamCity_V805_L102
      Case 806
        If licenseeVersion = 102 Then Return GameId.Batman3Gangland_V806_L102
        If licenseeVersion = 103 Then Return GameId.Batman3_V806_L103
        ' Several licensee versions under file version 806 each map to their own member; only
        ' these exact values match, so 806/126 returns Generic.
        If licenseeVersion = 124 Then Return GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124
        If licenseeVersion = 125 Then Return GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125
        If licenseeVersion = 127 Then Return GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127
        If licenseeVersion = 135 Then Return GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135
        If licenseeVersion = 137 Then Return GameId.Batman3ArkhamOriginsPS3_V806_L137
        If licenseeVersion = 138 Then Return GameId.Batman3_V806_L138
      Case 807
        If licenseeVersion = 103 Then Return GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103
        If licenseeVersion = 104 Then Return GameId.Batman3ArkhamOriginsOnline_V807_L104
        If licenseeVersion = 137 Then Return GameId.Batman3_V807_L137
        If licenseeVersion = 138 Then Return GameId.Batman3ArkhamOrigins_V807_L138
      Case 813
        If licenseeVersion = 8 Then Return GameId.LollipopChainsaw_V813_L8
      Case 819
        If licenseeVersion = 0 Then Return GameId.Contrast_V819L0
      Case 831
        If licenseeVersion = 0 Then Return GameId.Chivalry_V831_L0
      Case 832
        If licenseeVersion = 21 Then Return GameId.RememberMe_V832_L21
        If licenseeVersion = 46 Then Return GameId.Borderlands2_V832_L46
      Case 835
        If licenseeVersion = 56 Then Return GameId.GoWU_V835_L56
      Case 845
        If licenseeVersion = 4 Then Return GameId.DmC_V845_L4
        If licenseeVersion = 59 Then Return GameId.XCom_EnemyUnknown_V845_L59
        If licenseeVersion = 64 Then Return GameId.XCom_EnemyUnknown_V845_L64
        ' An inclusive range: any licensee version from 101 to 108 under file version 845 returns
        ' the single L101_108 member, while 109 through 119 fall through to Generic.
        If licenseeVersion >= 101 AndAlso licenseeVersion <= 108 Then Return GameId.XCom2_V845_L101_108
        If licenseeVersion = 120 Then Return GameId.XCom2WarOfTheChosen_V845_L120
      Case 846
        If licenseeVersion = 108 Then Return GameId.XCom2_V846_L108
        If licenseeVersion = 181 Then Return GameId.Transformers_V846_L181_OverrideV566
      Case 849
        If licenseeVersion = 85 Then Return GameId.LostPlanet3_V849_L85
        If licenseeVersion = 32795 Then Return GameId.XcomB_Declassified_V849_L32795
      Case 852
        If licenseeVersion = 0 Then Return GameId.Chivalry_V852_L0
      Case 860
        If licenseeVersion = 89 Then Return GameId.LostPlanet3_V860_L89
        If licenseeVersion = 91 Then Return GameId.LostPlanet3_V860_L91
        If licenseeVersion = 93 Then Return GameId.Murdered_V860_L93
        If licenseeVersion = 94 Then Return GameId.LostPlanet3_V860_L94
        If licenseeVersion = 97 Then Return GameId.LostPlanet3_V860_L97
        If licenseeVersion = 98 Then Return GameId.LostPlanet3_V860_L98
        ' The largest licensee value in this group still fits comfortably within UShort, and it is
        ' tested after the small values, though none of the tests can overlap.
        If licenseeVersion = 26985 Then Return GameId.FableAnniversary_V860_L26985
      Case 861
        If licenseeVersion = 0 Then Return GameId.AbyssOdyssey_V861_L0
      Case 863
        If licenseeVersion = 32995 Then Return GameId.Batman4ArkhamKnight_V863_L32995
      Case 867
        If licenseeVersion = 9 Then Return GameId.Gigantic_V867_L9
      Case 868
        If licenseeVersion = 2 Then Return GameId.Guilty_V868_L2
        If licenseeVersion = 3 Then Return GameId.Outlast_V868_L3
        If licenseeVersion = 9 Then Return GameId.DirtyBomb_v868L9
        ' Ranges 18–19 and 20–21 return two separate members, and 22 and 32 are then matched
        ' exactly; licensee versions 23 through 31 therefore fall through to Generic.
        If licenseeVersion >= 18 AndAlso licenseeVersion <= 19 Then Return GameId.RocketLeague_V868_L18_19
        If licenseeVersion >= 20 AndAlso licenseeVersion <= 21 Then Return GameId.RocketLeague_V868_L20_21
        If licenseeVersion = 22 Then Return GameId.RocketLeague_V868_L22
        If licenseeVersion = 32 Then Return GameId.RocketLeague_V868_L32
      Case 869
        If licenseeVersion = 5 Then Return GameId.GRAV_V869_L5
      Case 871
        If licenseeVersion = 1117 Then Return GameId.KillingFloor2_V871_L1117
      Case 872
        If licenseeVersion = 0 Then Return GameId.VanishingOfEthanCarter_V872_L0
      Case 877
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V877_L5
      Case 881
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V881_L5
      Case 882
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V882_L5
        If licenseeVersion = 66 Then Return GameId.Outlast2_V882_L66
        If licenseeVersion = 200 Then Return GameId.Outlast2_V882_L200
      Case 884
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V884_L5
        ' The same file version can hold unrelated members under different licensee values, so
        ' both numbers are always needed to identify a package.
        If licenseeVersion = 46 Then Return GameId.BorderlandsTheHandSomeCollection_V884_L46
      Case 885
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V885_L5
      Case 887
        If licenseeVersion = 41 Then Return GameId.BulletstormFullClipEdition_V887_L41
      Case 888
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V888_L5
      Case 889
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V889_L5
      Case 893
        If licenseeVersion = 5 Then Return GameId.AHatInTime_V893_L5
        If licenseeVersion = 21 Then Return GameId.RememberMe_V893_L21
      Case 895
        If licenseeVersion = 46 Then Return GameId.Borderlands2VR_V895_L46_OverrideV832
      Case 904
        If licenseeVersion = 9 Then Return GameId.SpecialForce2_V904_L9
        ' The last group tests only 9 and 14; other licensee versions under 904 reach the fallback
        ' below.
        If licenseeVersion = 14 Then Return GameId.SpecialForce2_V904_L14
    End Select
    ' Reached both when the file version has no Case and when its Case matches no licensee test;
    ' callers receive Generic rather than an exception or Nothing.
    Return GameId.Generic
  End Function
End Class
End Namespace
