Namespace PackageProfiles
    ''' <summary>
    ''' Every value is explicit, so reordering lines changes nothing. Changing a number changes
    ''' which profile that integer selects.
    ''' </summary>
    Public Enum GameId
        ''' <summary>
        ''' Generic is 0, so a GameId field that was never set selects it.
        ''' </summary>
        Generic = 0

        ''' <summary>
        ''' Names carry the two version numbers in the order given in the comments below.
        ''' </summary>
        TomClancyR6Vegas2_V241_L71 = 1
        ''' <summary>
        ''' Licensee version 0 recurs in many names, down to UT3_V512_L0, so L0 alone never marks
        ''' one game.
        ''' </summary>
        TomClancyEndWar_V329_L0 = 2

        Strangle_V375_L25 = 3
        A51_V377_L25 = 4
        Wheelman_V390_L32 = 5

        ''' <summary>
        ''' The two APB entries share file version 547 and differ only by licensee version, 31
        ''' against 32, so each pair of numbers gets its own value.
        ''' </summary>
        APB_V547_L31 = 6
        APB_V547_L32 = 7

        DarkVoid_V576_L61 = 8
        DarkVoid_V576_L66 = 9

        ''' <summary>
        ''' Licensee versions can be large: this name carries 32771, and later names carry 26985,
        ''' 32995 and 32795; the enum value is only the profile index, not either version.
        ''' </summary>
        MortalOnline_V678_L32771 = 10

        'Bioshock Profiles                  PackageFileVersion, PackageFileLicenseeVersion
        Bioshock3_V727_L75 = 11
        ''' <summary>
        ''' For example, Bioshock3_V727_L75 reads as PackageFileVersion 727 and
        ''' PackageFileLicenseeVersion 75, and this entry differs from it only by licensee version
        ''' 78.
        ''' </summary>
        Bioshock3_V727_L78 = 12

        'Aliens Colonial Marines            PackageFileVersion, PackageFileLicenseeVersion
        AliensCM_V787_L47 = 13

        TNAImpact_V380_L35 = 14
        WWEAllStars_V398_L37 = 15

        'Mass Effect Profiles
        MassEffect_V391_L92 = 16
        MassEffect_V491_L1008 = 17
        MassEffect2_V512_L130 = 18
        MassEffect3_V684_L185 = 19
        MassEffect3_V684_L194 = 20
        ''' <summary>
        ''' Values follow listing order, not game or version: MassEffect1_V684_L153 takes 21, after
        ''' MassEffect3_V684_L194 at 20.
        ''' </summary>
        MassEffect1_V684_L153 = 21
        MassEffectLE1_V684_L171 = 22
        MassEffectLE2_V684_L168 = 23
        MassEffectLE3_V685_L205 = 24

        'Mortal Kombat Profiles
        MK_MortalKombatVsDCUniverse_V402_L30 = 25
        MK_MortalKombatKompleteEdition_V472_L46 = 26
        MK_Injustice_V573_L49 = 27
        MK_MortalKombatX_V677_L157 = 28

        Huxley_V402_L0 = 29
        Huxley_V402_L10 = 30
        ''' <summary>
        ''' A name with two licensee numbers, such as L13_16, still maps to one enum value; the enum
        ''' sets no rule for how the two numbers are used.
        ''' </summary>
        Huxley_V491_L13_16 = 31
        Huxley_V496_L16 = 32
        Huxley_V496_L17_21 = 33
        Huxley_V496_L22_23 = 34

        'Transformers Profiles              FileVersion, PackageFileLicenseeVersion
        Transformers_V511_L39 = 35
        Transformers_V511_L144 = 36
        Transformers_V511_L145 = 37
        Transformers_V537_L174 = 38
        ''' <summary>
        ''' The name adds an Override part after the two version numbers, but the enum value carries
        ''' none of it, being just 39.
        ''' </summary>
        Transformers_V846_L181_OverrideV566 = 39

        'Planet 51
        Planet51_V547_L4 = 40
        Tera_V574_L9_10 = 41
        Tera_V610_L13_14 = 42
        GearsOfWar_V490_L9 = 43

        'GearsOfWarUltimate
        GoWU_V835_L56 = 44

        Gigantic_V867_L9 = 45
        ''' <summary>
        ''' This name writes its licensee version without the L, and later names such as
        ''' MortalKombat11_v769L157 use a lowercase v with no underscore, so the names do not share
        ''' one exact format.
        ''' </summary>
        DCUniverse_V648_6405 = 46
        Batman_V576_L21 = 47
        Batman2ArkhamCity_V805_L101 = 48
        Batman2ArkhamCity_V805_L102 = 49
        Batman3_V806_L103 = 50
        Batman3ArkhamOriginsPS3_V806_L137 = 51
        Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124 = 52
        Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125 = 53
        Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127 = 54
        Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135 = 55
        Batman3_V806_L138 = 56
        ''' <summary>
        ''' Batman3 entries span file versions 806 and 807 and reuse licensee numbers across them,
        ''' such as 103 with both 806 and 807, so both numbers are needed to tell them apart.
        ''' </summary>
        Batman3ArkhamOriginsOnlinePS3_V807_L103 = 57
        Batman3_V807_L137 = 58
        Batman3ArkhamOrigins_V807_L138 = 59
        Batman3Gangland_V806_L102 = 60
        Batman4ArkhamKnight_V863_L32995 = 61
        Batman3ArkhamOriginsOnline_V807_L104 = 62
        ''' <summary>
        ''' All four Rocket League entries sit at file version 868 and split by licensee version
        ''' alone.
        ''' </summary>
        RocketLeague_V868_L18_19 = 63
        RocketLeague_V868_L20_21 = 64
        RocketLeague_V868_L22 = 65
        RocketLeague_V868_L32 = 66
        MagnaCarta_V446_L25 = 67
        AVA_V451_L52 = 68
        AVA_V451_L53 = 69
        ArmyOf2_V445_L79 = 70
        ArmyOf2_V482_L22 = 71
        ArmyOf2_V483_L4317 = 72
        Thief4_V721_L148 = 73
        Bulletstorm_V742_L29 = 74
        BulletstormFullClipEdition_V887_L41 = 75
        AlphaProtocol_V539_L91 = 76
        Undertow_V435_L0 = 77
        Borderlands_V584_L57 = 78
        Borderlands_V584_L58 = 79
        Borderlands_V595_L58 = 80
        ''' <summary>
        ''' The GOTY entry with file version 594 takes 81, after the 595 entry at 80, again showing
        ''' that numbering does not track version.
        ''' </summary>
        BorderlandsGOTY_V594_L58_OverrideV584 = 81
        Borderlands2_V832_L46 = 82
        BorderlandsTheHandSomeCollection_V884_L46 = 83
        Borderlands2VR_V895_L46_OverrideV832 = 84
        XCom_EnemyUnknown_V845_L59 = 85
        XCom_EnemyUnknown_V845_L64 = 86
        XcomB_Declassified_V849_L32795 = 87
        XCom2_V845_L101_108 = 88
        XCom2_V846_L108 = 89
        XCom2WarOfTheChosen_V845_L120 = 90
        Murdered_V860_L93 = 91
        VanishingOfEthanCarter_V872_L0 = 92
        AliceMadnessReturs_V690_L0 = 93
        Injustice2_V732_L157 = 94
        LeisureSuitLarry_V531_L0 = 95
        Dishonored_V801_L30 = 96
        DishonoredPS4_V804_L42 = 97
        DestroyAllHumans_V539_L90 = 98
        DestroyAllHumans_V455_L90 = 99
        Fury_V407_L26 = 100
        Fury_V407_L36 = 101
        Singularity_V584_L126 = 102
        ShadowsDamned_V706_L28 = 103
        Enslaved_V673_L2 = 104
        Frontlines_V433_L52 = 105
        Frontlines_V576_L100 = 106
        MOHA_V421_L11 = 107
        MOH2010_V581_L58 = 108
        TLR_V507_L11 = 109
        Dust514_V708_L35 = 110
        Turok_V393_L46 = 111
        Turok_V393_L58 = 112
        FableAnniversary_V860_L26985 = 113
        RememberMe_V832_L21 = 114
        RememberMe_V893_L21 = 115
        MirrorsEdge_V536_L43 = 116
        FiftyCent_V538_L73 = 117
        CrimeCraft_V576_L5 = 118
        Legendary_V567_L39 = 119
        SpecialForce2_V904_L9 = 120
        SpecialForce2_V904_L14 = 121
        DmC_V845_L4 = 122
        Guilty_V868_L2 = 123
        ''' <summary>
        ''' File version 868 is shared by Rocket League, Guilty, Outlast and DirtyBomb, so the file
        ''' version alone cannot select one of these profiles.
        ''' </summary>
        Outlast_V868_L3 = 124
        Outlast2_V882_L66 = 125
        Outlast2_V882_L200 = 126
        LostPlanet3_V636_L51 = 127
        LostPlanet3_V849_L85 = 128
        LostPlanet3_V860_L89 = 129
        LostPlanet3_V860_L91 = 130
        LostPlanet3_V860_L94 = 131
        LostPlanet3_V860_L97 = 132
        LostPlanet3_V860_L98 = 133
        AbyssOdyssey_V861_L0 = 134
        ''' <summary>
        ''' MortalKombat11 sits far from the MK_ group at 25 to 28 and drops the MK_ prefix, so
        ''' grouping by name prefix misses it.
        ''' </summary>
        MortalKombat11_v769L157 = 135
        DirtyBomb_v868L9 = 136
        Contrast_V819L0 = 137
        ''' <summary>
        ''' A Hat in Time takes eight consecutive values, 138 to 145, all at licensee version 5 with
        ''' file versions from 877 to 893.
        ''' </summary>
        AHatInTime_V877_L5 = 138
        AHatInTime_V881_L5 = 139
        AHatInTime_V882_L5 = 140
        AHatInTime_V884_L5 = 141
        AHatInTime_V885_L5 = 142
        AHatInTime_V888_L5 = 143
        AHatInTime_V889_L5 = 144
        AHatInTime_V893_L5 = 145
        GRAV_V869_L5 = 146
        KillingFloor2_V871_L1117 = 147
        HourOfVictory_V462_L0 = 148
        HuntedDemonForge_V709_L0 = 149
        Chivalry_V831_L0 = 150
        Chivalry_V852_L0 = 151
        MondayNightCombat_V628_L0 = 152
        MondayNightCombat_V631_L0 = 153
        MondayNightCombat_V638_L0 = 154
        TurningPoint_V511_L364 = 155
        SpecOps_V737_L22 = 156
        SpecOps_V740_L26 = 157
        TronEvolution_V648_L3 = 158
        Saw_V584_L3 = 159
        XMenWolverine_V568_L101 = 160
        KaraTeka_V539_L47 = 161
        BIA_V512_L35 = 162
        UT3_V512_L0 = 163

        ''' <summary>
        ''' Values run from 0 to 164 without gaps, so a new profile takes 165 and leaves existing
        ''' numbers unchanged.
        ''' </summary>
        LollipopChainsaw_V813_L8 = 164
        ''' <summary>
        ''' The name uses a lowercase v and the smallest file version in the list, 120, and takes
        ''' 165 right after 164.
        ''' </summary>
        RiseOfTheTombRaider_v120_L51 = 165
    End Enum
End Namespace
