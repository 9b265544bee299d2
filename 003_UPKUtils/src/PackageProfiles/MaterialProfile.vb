' Builds, for one package profile identity, the layout switches and byte counts that describe how
' a Material object's serialized data is arranged, and exposes them through IMaterialProfile. The
' constructor fills the private fields in three passes that must stay in this order: fixed
' defaults, then tiers chosen by profile.FileVersion, then per-GameId overrides, so a later
' assignment replaces an earlier one. The game pass also decides IsSupported. Every backing field
' is private and written only in the constructor, so each read-only property returns a value fixed
' at construction. ArePropertiesEqual compares all 28 of these values, 18 booleans and 10 Int32
' counts, against another material profile.
Imports UPK.Utils.GameProfiles

Namespace PackageProfiles
''' <summary>
''' Holds one material layout per PackageProfileId. Each field not assigned by any pass keeps the
''' .NET default, False for Boolean and 0 for Int32, so a switch that is absent from both the
''' version tiers and the game case is simply off.
''' </summary>
Public Class MaterialProfile : Inherits ProfileBase : Implements IMaterialProfile

    ''' <summary>
    ''' Any new override must go after the version tiers, either inside the Select Case or after it.
    ''' If it is placed before the FileVersion checks, a tier that assigns the same field overwrites
    ''' it without any error.
    ''' </summary>
    Public Sub New(profile As PackageProfileId)
        ' Passes the identity and the label "Material" on to ProfileBase before any field is set.
        ' GameId, FileVersion and Platform are read directly from the profile argument below.
        MyBase.New(profile, "Material")

        ' Defaults
        _HasMaterialResource = True
        ' These defaults hold wherever no tier or game case touches them. For example, FileVersion
        ' 660 with an unlisted GameId keeps every value here and gains only the two
        ' referenced-texture flags from the branch for 656 and above, because 660 is below 673 and
        ' below 853.
        _HasMaterialResourceStructureUnkInt32 = True
        _HasMaterialResourceStringArray = True
        _HasMaterialResourceReferenceMap = True
        _HasMaterialResourceParam1_24 = True
        ' &H10 is 16. Both array sizes start at 16, and the older tiers below lower them to 12
        ' (&HC) or to 0.
        _MaterialResourceParam2_ArraySize = &H10
        _OptionalMaterialResourceParam6_ArraySize = &H10

        '0c,Material10,263,0: GooExponent=0.000000 GooBrightness=0.000000 GooSpeed=0.000000 GooIsDrippy=False
        '0c,Material10,190,0: Param3=0
        '0c,Material26,312,0: Param5=0.000000

        If profile.FileVersion < 242 Then
            ' PermutationBase array instead of material resource
            _HasMaterialResource = False
            ' Fields start False, so below 242 these two optional switches stay off. All other
            ' defaults also survive this tier: the string array, reference map, Param1_24 and
            ' StructureUnkInt32 flags stay True and both array sizes stay 16 unless a game case
            ' changes them.
            _HasOptionalMaterialResource = False
            _HasOptionalMaterialParameters = False
        ElseIf profile.FileVersion < 656 Then
            ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
            '00,56,Material,368,0,MassEffect$Character.Faces.FaceQINPCHenryDNoFeaturesPuncture,Core
            '00,Gears1,ShaderCache.SCExp.GCGamerOTLTech

            'Exponent, Brightness, Speed, Drippy
            'Shaderfix
            '00,Material,379,0,WAR_Master$Weapons.LMG.LMG_SM,WAR_Master

            ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
            '12,56,Material,368,0,MassEffect$Character.HumanFemale.Material.HumanFamale_ArmorMeshArms,Core
            '12,56,Material,373,0,MassEffect$Character.HumanFemale.Material.HumanFamale_ArmorMeshChest,Core
            '12,NormalGorilla,QImposter.QSnowFoot2,Engine
            '12,NormalGorilla,QImposter.NormalGorilla.TextureSelected.NormalHead,Engine
            '12,NormalGorilla,QImposter.NormalGorilla.Platinum.NormalHead,Engine
            '12,QBrains,NormalMaps.QBrains.NormalHead,Engine

            ' Early Format (ME1 - LE)
            _HasLegacyMaterialExpressions = True
            ' Both legacy expression flags hold for the whole range 242 through 655. No game case
            ' in this constructor sets either of them back to False, so only the nested checks
            ' below vary within this range.
            _HasOptionalLegacyMaterialExpressions = True

            ' Below 462 the first resource block loses its string array and its Param1_24 part,
            ' and expression data carries strings. Each deeper check only narrows these settings
            ' further.
            If profile.FileVersion < 462 Then
                _HasMaterialExpressionWithStrings = True
                _HasMaterialResourceStringArray = False
                _HasMaterialResourceParam1_24 = False
                ' &HC is 12. This tier is the first place where the byte count after Param1
                ' becomes non-zero.
                _AfterMaterialResourceParam1_ByteCount = &HC

                ' Below 394 the second array is empty and neither optional block is present. This
                ' is also the only version tier below 853 that sets ExtraDataSize, here to 4.
                If profile.FileVersion < 394 Then
                    ' Mass Effect Ghost Variety / Ancient World
                    '02,272,0,Material,243,0

                    _MaterialResourceParam2_ArraySize = 0
                    ' StructureUnkInt32 is turned off here and again below 429. Its True value
                    ' from the defaults survives only from 429 through 461 in this sub-range, and
                    ' from 462 up to the next tiers.
                    _HasMaterialResourceStructureUnkInt32 = False
                    _HasOptionalMaterialResource = False
                    _HasOptionalMaterialParameters = False
                    _ExtraDataSize = 4

                Else
                    ' Mass Effect Ghost Mystery
                    '12,272,0,Material,243,0: PermutationBase_0.PermutationBase_0_Head: Param2(01=3): Param3=24 Param4=0
                    '12,280,0,Material,243,0: Material_0.DemoPrototypeSunset: Param2(01=3): Param3=24 Param4=0

                    ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
                    '12,Material,243,0,MassEffect$Character.Head.PermutationBase_0.PermutationBase_0_Head,Core
                    '12,Material,243,0,MassEffect$Character.Head.PermutationBase_0.Material_0.PlayerHair,Core

                    _MaterialResourceParam2_ArraySize = &HC
                    ' For versions 394 through 461 the optional resource and optional parameters
                    ' are switched on. Both optional arrays shrink to 12 entries, and the optional
                    ' parameters have no Param5_24 part.
                    _HasOptionalMaterialResource = True
                    _HasOptionalMaterialResourceReferenceMap = True
                    _HasOptionalMaterialResourceParam4_24 = True
                    _HasOptionalMaterialParameters = True

                    ' Param5_24 is already False by default. This assignment leaves it unchanged
                    ' for versions 394 through 461.
                    _HasOptionalMaterialParametersParam5_24 = False
                    _OptionalMaterialResourceParam6_ArraySize = &HC

                    ' Trace for FileVersion 420: it is below 656, 462 and 394-or-above, and below
                    ' 429. The result is StringArray False, Param1_24 False, After byte count 12,
                    ' Param2 size 12, and the optional resource on with its reference map and
                    ' Param4_24. StructureUnkInt32 and the optional parameter Int32 are both
                    ' False.
                    If profile.FileVersion < 429 Then
                        ' Mass Effect Ghost Mystery: Prelude
                        ' .. \~Prelude\Binaries\Win32\ME1CPrelude.exe 0x00510530
                        '00,PRL_NeuralTap,Props.PRL_Props.PRL_NeuralTapHookBase_01,Prelude
                        '02,PRL_NeuralTap,Props.PRL_NeuralTapOscilliscope,Prelude
                        '12,PRL_NeuralTap,Props.PRL_NeuralTapHookBase_01,Prelude
                        '12,PRL_Forest,WoodDeck,Prelude
                        '12,PRL_Forest,Vegetation.PRL_Forest_BushB,Prelude

                        _HasMaterialResourceStructureUnkInt32 = False
                        _HasOptionalMaterialParametersInt32 = False

                    Else
                        ' Mass Effect Ghost Siege
                        ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
                        '12,Material,243,0,MassEffect$Ship.Materials.M_MAL_Frigate_Ext_DMG2,Core

                        _HasMaterialResourceStructureUnkInt32 = True
                        ' Setting StructureUnkInt32 to True restates the default. Only the
                        ' optional parameter Int32 actually changes from its starting value for
                        ' versions 429 through 461.
                        _HasOptionalMaterialParametersInt32 = True

                    End If

                End If
            Else
                ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
                '02,Material,462,0,MassEffect$Character.Faces.FaceQFemale02MNoFeaturesScrapper,Core : 0
                '02,Material,471,0,MassEffect$Character.Faces.FaceQINFVYFHairShaved01,Core : 1

                ' .. \MassEffect\Binaries\Win32\ME1C.exe 0x00510530
                '02,Hench,QImposter.Hording.HoardingGen,Engine : 0
                '02,NormalGorilla,Hench.Lambert.Hair,Core : 1
                '12,NormalGorilla,Hench.Kendra.Hair,Core : 1
                '02,112,Material,470,0,Hench,QImposter.QFoxSolidTrim,Engine : 2
                '02,134,Material,470,0,Hench,QImposter.Gorilla.Material37,Engine : 3
                '02,89,Material,470,0,NormalGorilla,NormalMaps.PumpedUpMechPerm2,Engine : 4
                '02,24,Material,470,0,Hench,QImposter.QIslandBoatFire,Engine : 5
                '02,22,Material,470,0,HospitalLayer,QImposter.qim_hospitalhallwayQ17HSPT04LH,Engine : 6

                ' New Format (ME1 - LE)
                _HasMaterialExpressionWithStrings = False
                ' For versions 462 through 655 every optional switch except Param5_24 is on, and
                ' StructureUnkInt32 and the string array are True again. Both of those matter
                ' because the sub-tier below 462 had cleared the string array.
                _HasMaterialResourceStringArray = True
                _HasMaterialResourceParam1_24 = False
                _HasMaterialResourceStructureUnkInt32 = True
                _HasOptionalMaterialResource = True
                _HasOptionalMaterialResourceStringArray2 = True
                _HasOptionalMaterialResourceReferenceMap = True
                _HasOptionalMaterialResourceParam4_24 = True
                _HasOptionalMaterialParameters = True
                _HasOptionalMaterialParametersParam5_24 = False
                _HasOptionalMaterialParametersInt32 = True
                ' The three sub-tiers differ only in sizes. Below 507 they are 12, 12 and 12. From
                ' 507 through 539 they are 12, 16 and 16. From 540 through 655 they are 16, 16 and
                ' 16, plus a 4-byte optional parameter block. For example, FileVersion 520 gives
                ' After byte count 12, Param2 size 16 and Param6 size 16.
                If profile.FileVersion < 507 Then
                    ' .. \MassEffect3\Binaries\Win32\MassEffect3.exe  0x10032E68
                    '00,Material,606,0,Pawns_SP.Vehicles.VGR_Mako.Material.VGR_Pupils,GameArt : 0 nameid(225)
                    _AfterMaterialResourceParam1_ByteCount = &HC

                    _MaterialResourceParam2_ArraySize = &HC
                    _OptionalMaterialResourceParam6_ArraySize = &HC
                ElseIf profile.FileVersion < 540 Then
                    ' .. \MassEffect3\Binaries\Win32\MassEffect3.exe  0x10032E68
                    '02,Material,606,0,Pawns_SP.Vehicles.VGR_Mako.Material.VGR_Pupils_Part2,GameArt       : 0 nameid(226)

                    _AfterMaterialResourceParam1_ByteCount = &HC

                    _MaterialResourceParam2_ArraySize = &H10
                    _OptionalMaterialResourceParam6_ArraySize = &H10
                Else
                    ' .. \MassEffect3\Binaries\Win32\MassEffect3.exe  0x10032E68
                    '02,Material,646,8528,Anim.RandomLibraries.A_votech_airlock_GH1_Rand_01,Cinematics    : 0 nameid(274)

                    _AfterMaterialResourceParam1_ByteCount = &H10

                    _MaterialResourceParam2_ArraySize = &H10
                    ' Only this sub-tier, 540 through 655, sets
                    ' OptionalMaterialParametersByteCount in the version pass. Game cases may
                    ' still replace it, for example with 8, 16, 20 or 52.
                    _OptionalMaterialParametersByteCount = 4
                    _OptionalMaterialResourceParam6_ArraySize = &H10
                End If
            End If
        Else
            ' new format
            _HasReferencedTextures = True
            ' Every version from 656 up gets both referenced-texture flags. The optional resource
            ' and parameter switches are added only by the two ranges below, so versions 656
            ' through 672 and 710 through 852 keep them off unless a game case sets them.
            _HasOptionalReferencedTextures = True

            ' The range is inclusive at both ends: 673 and 709 both qualify, 672 and 710 do not.
            ' Unlike the block for 853 and above, this one leaves
            ' OptionalMaterialResourceByteCount and ExtraDataSize at 0.
            If profile.FileVersion >= 673 AndAlso profile.FileVersion <= 709 Then
                '06,Material,674,57,TextureFlipbook,Core,forsaken.Locations.GardenSUN.Background.Sun_Spritsheet
                '06,4154,Material,710,18872,Core,Ninja.Env.SUNROLL.Exterior.G_FLOWERS.graves
                '00,8528,Material,735,1763,MaleziaClamArea1,MaleziaClamArea1.GameplayFx.ClamAnim_DuraRock_01

                ' new format 674++
                _HasOptionalMaterialResource = True ' if unreal version >= 673
                _HasOptionalMaterialResourceStringArray2 = True
                _HasOptionalMaterialResourceReferenceMap = True
                _HasOptionalMaterialResourceParam4_24 = True
                _HasOptionalMaterialParametersInt32 = True
                _HasOptionalMaterialParameters = True
                _HasOptionalMaterialParametersParam5_24 = True
            End If

            ' Sets the same optional switches as the 673–709 block and also two 12-byte sizes.
            ' Because the ranges do not overlap, a version from 853 up gets its optional switches
            ' only from here.
            If profile.FileVersion >= 853 Then
                _HasOptionalMaterialResource = True
                _OptionalMaterialResourceByteCount = 12
                _HasOptionalMaterialResourceStringArray2 = True
                _HasOptionalMaterialResourceReferenceMap = True
                _HasOptionalMaterialResourceParam4_24 = True
                _HasOptionalMaterialParameters = True
                _HasOptionalMaterialParametersParam5_24 = True
                _HasOptionalMaterialParametersInt32 = True
                ' ExtraDataSize becomes 12 for every version from 853 up. Many game cases below
                ' replace it, for example with 8, 16, 36 or 40.
                _ExtraDataSize = 12
            End If

            If profile.FileVersion >= 858 Then
                ' Any version that reaches this check, 858 or higher, has already received the
                ' settings for 853 and above. Several game cases below set this mask back to
                ' False, and two older cases force it to True.
                _HasUnknownMaskInt32 = True
            End If
        End If

        ' IsSupported
        ' Internal IsSupported, starts with false, games version need to opt-in
        IsSupported = False

        ' IsSupported is False just before this Select. Every Case ends by assigning it, and Case
        ' Else assigns True, so a GameId not listed here is reported as supported with only the
        ' version-derived layout. Listed cases return False only where they say so explicitly or
        ' through a platform test.
        Select Case profile.GameId
            ' Keeps the version tiers except for a 12-entry second array and a 24-byte gap after
            ' Param1, then reports support.
            Case GameId.Strangle_V375_L25
                ' ..\Strangle\Binaries\Win32\Strangle.exe 0x00701440
                '06,3,0,Material,379,0: PermutationBase_25.NECO_Pnovaprinter_GLASS21,Core
                _MaterialResourceParam2_ArraySize = 12
                ' A value of 24 here replaces whatever the version tier chose. For example, if
                ' this game's FileVersion falls in 242 through 461, the tier's 12 becomes 24.
                _AfterMaterialResourceParam1_ByteCount = 24

                IsSupported = True
            Case GameId.A51_V377_L25
                ' ..\A51Prototype\Binaries\Win32\A51.exe 0x0050E070
                '00,0,0,Material,381,0: Material_6.A51_metalic_sign03,A51
                _MaterialResourceParam2_ArraySize = 12

                IsSupported = True
            ' These two GameIds change no layout value and end unsupported. Their profile is
            ' exactly what the version tiers produced, with IsSupported False.
            Case GameId.TNAImpact_V380_L35, GameId.WWEAllStars_V398_L37
                ' ..\TNA\Binaries\Win32\TNA.exe 0x00937220
                '00,272,0,Material,387,0,TNA.TNA_Card_09_Wade_Barrett.M_TNA_Card_09_Wade_Barrett,TNA
                ' ..\WWE12PS3\ps3_data_u7\guest\packages\Wheels\PS3\Level100WebMenu.Level100WebMenu.PS3
                '256 bytes in size
                '00, 16, 0, Material, 404, 0,  Wheels.WWEMenu, Core
                ' ..\WWESD09\data\Guest\Packages\Wheels\PC\Level100WebMenu.Level100WebMenu
                '256 bytes in size
                '00,16,0,Material,416,0,Wheels.WWEMenu,Core

                'Unreal 380 also has "normal innostream + removing first 2 bytes + deflate"
                ' ..\TNA\Binaries\Win32\TNA.exe "0x0x108CBBFC"
                'Last 4 Bytes in the offset table entry is: 01 00 00 af -> 0xAF000001 = has FirstCheckByte=1 & 0x2f = Deflate
                '00,141,0,Material,560,15,MultiMeshActor0-1674.MaterialInstanceConstant_2813
                IsSupported = False
            ' Changes no layout value and ends unsupported, like the case above.
            Case GameId.ArmyOf2_V445_L79
                ' .. Army of 2 uses custom packageSummary format
                '00,Texture2D,1032,Army2.Misc.Label.Distance,Core,445
                IsSupported = False
            ' Keeps the optional parameters on with a 16-byte block while turning the optional
            ' resource off. It sets Param6 to 12 entries and ExtraDataSize to 68.
            Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                _AfterMaterialResourceParam1_ByteCount = 16

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = True
                _OptionalMaterialParametersByteCount = 16
                _OptionalMaterialResourceParam6_ArraySize = 12

                _ExtraDataSize = 68

                IsSupported = True
            ' Like the previous case, the byte count after Param1 is 16. Both optional blocks are
            ' off here, and the extra data is 64 bytes instead of 68.
            Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                ' .. pc_data_u11_dlc_i_SuperheroPatch_DLC.zip\DLC\278610\Data\dlm\dlc_i_superheropatch\pc\packages\Scripts\systemscripts.pc

                _AfterMaterialResourceParam1_ByteCount = 16

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                _ExtraDataSize = 64

                IsSupported = True
            ' Layout values are assigned (both optional blocks off, 84 extra bytes), but the case
            ' ends unsupported. These values still take part in ArePropertiesEqual.
            Case GameId.MassEffect_V491_L1008
                '00,MaterialInstanceVectorParam_132,PC_Character_Materials.HumanFemale.Hairpin,ME3SP : 1 nameid(6917)
                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                _ExtraDataSize = 84

                'Unreal 491 Package ist also DefaultStringEncoding= ISO-8859-1 (.NET Windows-1252)

                'Unreal 491 has serialize/deserialize custom class "CustomClass8_13"
                'other unreal versions always serialize/deserialize "IsNullString()"

                'Unreal 491 has serialize/deserialize custom class "CustomClass7_20"
                'other unreal versions always serialize/deserialize "IsNullGuid()"
                IsSupported = False
            ' Both GameIds share one layout. The string array and StructureUnkInt32 are removed,
            ' both optional blocks are off, one extra expression collection is present and 12
            ' bytes follow Param1.
            Case GameId.Transformers_V511_L144, GameId.Transformers_V511_L145
                ' \Win64\Transformers.exe
                '02,Mat,512,Transformers[Full].TR_Char.VehicleParts.EnergonJetEngine.FX.EngergonEngineFX,Transformers : 1 nameid(98)
                '02,2144,Material,512,Transformers[Full].TR_Char.BOTCon.Material.Stat_Walkman.Stat_Walkman_Speaker,Transformers : 2 nameid(107)
                '02,3216,Material,512,Transformers[Full].TR_Char.Dinobots.Material_DNB_Moving.Dinobot.Dinobot_Horn,Transformers : 2 nameid(107)
                _HasMaterialResourceStringArray = False

                ' One of three cases that set ExtraExpressionCollectionCount. The others set 3.
                ' Every other GameId keeps 0.
                _ExtraExpressionCollectionCount = 1
                _AfterMaterialResourceParam1_ByteCount = &HC

                '02,3216,Material,512,0,Transformers(Full).TR_Char.Dinobots.Material_DNB_Moving.Dinobot.Dinobot_Horn : 2 nameid(107)
                _HasMaterialResourceStructureUnkInt32 = False

                '00,MaterialInstanceConstant_0,Bumblebee.Gotg_Baton,TransformersDark
                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                IsSupported = True
            ' Support here depends on platform rather than on any layout value. No field is
            ' changed in this case.
            Case GameId.Planet51_V547_L4
                ' .. <programdata>\Steam\steamapps\common\Planet 51\Planet51.exe 0x00001440
                '03,Material,549,8632,ENV.ENV_Machine,Core,P4
                '03,Material,549,8632,MULTI_FX.Meds.MED_Namebrand_Barrels_Static_02,ShooterMeds

                ' new format begin since v547
                ' SVN: UDK_3.01_Unrevised2_Final\PhatPC_DVD0\Planet\Planet51.exe 0x00001440
                '00,Material,554,351,PHAT_CHICKEN.Damageable.Torso_All_Damage,PHAT_CHICKEN : 1 nameid(23,0,0,1,117,1,1,5,359,0,0) nameid(257) unk0/unk1=False
                '00,Material,554,155272,PHAT_CHICKEN.Damageable.Poultry_Forcefieldblahblah_Interior2,PHAT_CHICKEN : 1 nameid(144,0,0,2,0,11,31,5,1,263,0,0) nameid(462) unk0/unk1=False
                '02,Material,554,2160,UI.Menu.UI_Subtitles,UI : 1 nameid(375,0,0,0,0,1,1,5,803,0,0) nameid(7539) unk0/unk1=False

                'SerializeObject() (F)raktUpk.exe 0x0ee10b0
                '02,Material,554,32398,Machinery_TECH.MachineryResources.Pod_Machinery.SM_Menu_Pod.Menu_Screen, I Am Alive, v554 176, Machinery_TECH? (artifacts in materials)
                '00,14904,Material,557,484,ENV.Background.M_ENV_DISTTerrain, Planet 51, v557. simple case.
                '02,84754,Staticmesh,133,808322,RoomsAndStatics.Statics.SM_ENV_Container4_Rope_005.RC_SM_ENV_Container4_Total,Lbp 133 Containers V2.upk
                '02,240678,Staticmesh,133,45134563,ENV_MetalFloor.Meshes.wall_arch_old_01.wall_arch_old_01,Lbp 133 Containers V2.upk

                'UnrealPak.exe 0x002C7C84
                '00,10568,Material,812,3905,MyFaceMT.Parts.body,PC_Character_Materials(P4Pac, A51Pac, TNA2010, ShooterMedsPc) : 0 nameid(85) null1=False
                '01,10568,Material,812,4020,MyFaceMT.Parts.Coat,P4Pac(PC_Character_Materials(P4Pac, A51Pac, TNA2010, ShooterMedsPc)) : 0 nameid(102) null1=False
                '02,16196,Material,812,6854,MSNC_Weapons.Knifes.G_Machete,PC_Character_Materials.MSNC.MSNC_Weapons(P4Pac, A51Pac, TNA2010, ShooterMedsPc) : 0 nameid(1809) null1=False

                If profile.Platform = Platforms.PS3 Then
                    IsSupported = False
                ElseIf profile.Platform = Platforms.XBox360 Then
                    IsSupported = False
                Else
                    IsSupported = True
                End If
            ' This case turns the legacy expression flags on regardless of FileVersion. For a
            ' version from 656 up it therefore combines them with the referenced-texture flags
            ' from the version pass.
            Case GameId.Transformers_V537_L174, GameId.Transformers_V846_L181_OverrideV566
                '.. <programdata>\Steam\steamapps\common\Transformers - Rise of the Dark Spark Demo\Universe\Go\steamassembly.dll
                ' With this version it looks similar with a serialized "UObject()" in Pos. 11 - 23
                ' With this version it looks similar with a serialized "UObject()" in Pos. 31 - 35
                ' With this version it looks similar with a serialized "UMaterial()" in Pos. 85 serialized "ucomponent()"            " little difference here
                '02,320,Material,566,102,Room_facet.Room_alpha_grate_facet_cal,Planet_Cybertron(MP) : 2 nameid(130,1407,207,0,5,57,51,5,526,33285,526,32975,0,400,0,401,0,886,0,887,0,851,0,852,0,1795,0)
                '02,1104,Material,566,15192,Bots.Autobots.Decos.BlueMessenger.B_logo, Bots.Autobots : 1 nameid(1546,0,0,0,0,114,117,5,3251,0,0) // diff to newer formats
                '02,1104,Material,566,15363,Sets.Visiting_Survivor_Team.PropsR.EmergencyLight3, Sets(Visiting_Survivor_Team) : 1 nameid(1546,0,0,0,0,114,117,5,3251,0,0)
                '02,2640,Material,616,12326,Level.Lockout1.M_lockout1_light_red_B,Core : 1 nameid(1632,340,289,48,1,286,241,5,1549,0,0)

                ' .. \Transformers.GO.03.10.13\! How to install.pdf
                'D:\Downloads\GoTFC_365\Data\pc_assets_common.zip\pc_assets_common\naturesounds.upk    12,Material,566,0,NS_Explosion.NS_Explosion,NatureSounds
                'D:\Downloads\GoTFC_365\Data\pc_assets_common.zip\Universe\MrGen.upk         02,Material,566,2649,MrGen.Universe.Props.Mdls.ReloadingStation,GameArt

                _HasMaterialResourceStringArray = False

                ' Forces both legacy flags True. For a FileVersion in 242 through 655 they already
                ' are, so the assignments matter only outside that range.
                _HasLegacyMaterialExpressions = True
                _HasOptionalLegacyMaterialExpressions = True

                _HasMaterialExpressionWithStrings = False 'There is a different hex pattern in midle of MaterialExpressions()

                '.. \Universe\2\GoTFC_365\Data\pc_assets_common.zip\pc_assets_common\sound.upk
                '01,818,Material,0,74015,Sounds.Nme.Bettle.V_Bette_Appears02,Sound
                _HasMaterialResourceParam1_24 = False '00,Ping_vehicle_large,New_Sounds.S_Ping_Object_00,New_Sounds 'In Legacy Engine here was an additional int32
                ' Both sizes are set to 0, and Param1_24 and StructureUnkInt32 are both off. No
                ' part of the first resource after its string or reference data is left on from
                ' the defaults.
                _AfterMaterialResourceParam1_ByteCount = 0 '.. pc_assets_common.zip\pc_assets_common\sound.upk 02,Material,566,0,Sounds.SFX.SFX_Weapon_Main_Bullet_Ricochet_02,Sound
                _MaterialResourceParam2_ArraySize = 0 '.. pc_assets_common.zip\pc_assets_common\sound.upk 02,Material,566,0,Sounds.SFX.SFX_Weapon_Main_Bullet_Ricochet_02,Sound
                _HasMaterialResourceStructureUnkInt32 = False

                _HasOptionalMaterialResource = False

                ' The optional resource is off but the optional parameters stay on with Param5_24,
                ' an Int32 and a 16-entry Param6 array. Both game cases share this combination.
                _HasOptionalMaterialParameters = True
                _HasOptionalMaterialParametersParam5_24 = True

                _OptionalMaterialResourceParam6_ArraySize = &H10
                _HasOptionalMaterialParametersInt32 = True ' they are now 6*byte

                ' A count of 3, shared with one later case, while the earlier case set 1.
                _ExtraExpressionCollectionCount = 3

                'Unreal 566 has also serialize/deserialize custom class "UModel()"

                IsSupported = True
            ' Only byte counts are assigned. Every boolean switch comes from the version tiers.
            ' The legacy expression extras are 4 and 8 bytes, and both the optional resource and
            ' extra data are &H24, which is 36 bytes.
            Case GameId.XMenWolverine_V568_L101 ' XMen: Wolverine (UbiSoft fork)
                '\Wolverine\Binaries\Win32\X_Men.exe 0x005108A0
                '02,Material,530,2707,XMEN_WOLVERINE_FXS.FX_XMEN_VFX_SUNBEAM_CYLINDER_BASE_MMTL,XMEN_Wolverine [Engine]
                _LegacyMaterialExpressionsExtraByteCount = 4
                _LegacyMaterialExpressionTimeExtraByteCount = 8

                _OptionalMaterialResourceByteCount = &H24
                _ExtraDataSize = &H24

                IsSupported = True

            ' Forces the mask Int32 on regardless of FileVersion. Below 858 the version pass would
            ' leave it off. The case also drops StructureUnkInt32 and both optional blocks and
            ' adds 80 extra bytes.
            Case GameId.MK_Injustice_V573_L49
                ' ..\_Unreal_4.0.1_run\Injustice_Dir\Binaries\Win64\Injustice.exe
                ' 02,Material,766,14923,FX.DandD.Water.D_D_Water_General_PlayerTrail,NamePackage : 2 nameid(67)
                ' 00,Material,767,14923,FX.DandD.Water.D_D_Water_General_PlayerTrail,NamePackage : 2 nameid(68)
                _HasUnknownMaskInt32 = True

                _HasMaterialResourceStructureUnkInt32 = False

                ' Param1_24 is re-enabled with a zero byte count after it. This matters for any
                ' FileVersion below 462, where the version tier had turned it off and set 12.
                _HasMaterialResourceParam1_24 = True
                _AfterMaterialResourceParam1_ByteCount = 0
                _MaterialResourceParam2_ArraySize = &HC

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                _ExtraDataSize = 80

                IsSupported = True

            ' Changes only two counts: &H14, which is 20 bytes after Param1, and an 8-byte
            ' optional parameter block. Both booleans and array sizes stay as the version pass
            ' left them.
            Case GameId.Frontlines_V576_L100
                ' .. \Frontlines\Binaries\Win32\FrontlinesUE3.exe 0x00499470
                ' 02,Material,584,16958,BatMaterialInstanceConstant_0.Part_Lamp_005_MAT,FrontlinesGC.upk : 1 nameid(100,0,120,122,40,2,33,0,5,9,0,1,0,0,0,0)

                _AfterMaterialResourceParam1_ByteCount = &H14

                _OptionalMaterialParametersByteCount = 8

                IsSupported = True

            ' The only case that sets AfterExpressionCollectionExtra2ByteCount, here to &H14,
            ' which is 20. The same case also sets three extra expression collections, 32 bytes
            ' after Param1 and a 52-byte optional parameter block.
            Case GameId.MOH2010_V581_L58
                ' .. \Medal_of_Honor_2010\Binaries\Win32\MedalOfHonor.exe 0x00528840
                ' 02,Material,585,25566,MasterMaterials.Huge_mesh_materials.map_detail06.MASTER_map_detail06_bump_spec_diff_rect,MasterMaterials : 2 nameid(100,120,40,2,33,1,1,32,5,4,0)

                _ExtraExpressionCollectionCount = 3
                _AfterExpressionCollectionExtra2ByteCount = &H14 '.. \Medal_of_Honor_2010\Binaries\Win32\MedalOfHonor.exe 0x00528840
                _AfterMaterialResourceParam1_ByteCount = &H20
                _OptionalMaterialParametersByteCount = 52

                IsSupported = True

            ' Only counts change. Legacy expression extras of 8 and 8, 32 bytes after Param1, a
            ' 36-byte optional resource, a 20-byte optional parameter block and 36 extra bytes.
            Case GameId.Singularity_V584_L126
                ' ..\Singularity\Bin\MoJoWin32_Shipping.exe 0x00523B88
                ' vgs\VertexAnimations.Krytec.Plant_alpha_single_gs , most Materials are derived by Material
                ' 02,Material,586,71015,DarkVoid.DVTerrain.HeavyStone.DV_t_heavystone01_norm ,DarkVoid : 0 nameid(525,0,0,0,32,1,1,32,5,4,0)

                _LegacyMaterialExpressionsExtraByteCount = 8
                _LegacyMaterialExpressionTimeExtraByteCount = &H8

                _AfterMaterialResourceParam1_ByteCount = &H20
                _OptionalMaterialResourceByteCount = &H24
                _OptionalMaterialParametersByteCount = &H14

                _ExtraDataSize = &H24

                IsSupported = True

            ' Sets 32 bytes after Param1 and a 20-byte optional parameter block, like the case
            ' above, but leaves every other value to the version pass.
            Case GameId.TronEvolution_V648_L3
                ' .. \TronEvolution\Binaries\Tron.exe 0x0050DB40 08,Material,644,99176,Game.Content.DLC01.Materials.Material_Sphere_Sky,Tron : 3 nameid(152,0,0,0,32,1,1,32,5,4,0)
                ' M_Rib.M_Ribs_GoldBase_Big ,Bosses(TronCombate4) : 0
                _AfterMaterialResourceParam1_ByteCount = &H20
                _OptionalMaterialParametersByteCount = &H14

                IsSupported = True

            ' Three GameIds share these legacy-expression settings. The case still ends
            ' unsupported, so the values are built but the profile is reported as unusable.
            Case GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
                ' ..\MortalCombatX\Win64\MortalKombatX.exe 0x0000AF40
                ' Texture2D_3181.Character.AY.Head.AY_Head_01_D AY_Head_Centerline_01 : 2 nameid(697)

                ' ..\Injustice2\Win64\Injustice2.exe 0x0000AF40
                ' Texture2D_3242.Shared.lights.FW_Blueprint_Rollover_A_MAT : 3 nameid(786,0)

                ' ..\MortalKombat11\Win64\MortalKombat11.exe 0x0000AF40
                ' Texture2D_2332.Crypt.Mat.CryptArenaFloor2 GraphCinematic : 2 nameid(786)

                _HasLegacyMaterialExpressions = True
                _HasMaterialExpressionWithStrings = False
                _HasMaterialResourceStringArray = False
                _HasMaterialResourceReferenceMap = True
                _LegacyMaterialExpressionsExtraByteCount = 4

                ' Assigning 0 restates the Int32 default. For this case the time extra count is
                ' therefore always 0, whatever the version pass did.
                _LegacyMaterialExpressionTimeExtraByteCount = 0

                ' Internal IsSupported, starts with false, games version need to opt-in
                IsSupported = False
            ' Param1_24 is on with 4 bytes after it and a 16-entry second array. Both optional
            ' blocks are off and the extra data is &H4C, which is 76 bytes.
            Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194
                ' .. \MassEffect3\Binaries\Win32\MassEffect3.exe  0x01098A80
                ' 02,Material,688,24,Texture2D.Other.DvrClouds.lightning_A9E9C54C,Core : 3 nameid(175,0,0,0,32,1,1,32,5,4) nameid(26204) unk0/unk1=False

                ' .. \MassEffect3\Binaries\Win32\MassEffect3.exe  0x0108CA70
                ' 00,Material,688,16340,Pawns_SP.Characters.ALL_TechnicalMaterials.Rookie_FX_M.Rookie_FX_M_001 FaceFX : 3 nameid(203,0,0,0,32,1,1,32,5,4)
                _HasMaterialResourceParam1_24 = True
                ' Param1_24 is forced True because the version tiers below 462 turn it off and the
                ' 462–655 tier also clears it. This case needs it regardless of version.
                _AfterMaterialResourceParam1_ByteCount = 4
                _MaterialResourceParam2_ArraySize = &H10
                _HasMaterialResourceStructureUnkInt32 = False
                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                '00,Material,688,21064,Pawns_SP.Characters.REA.Material.REA_Ambrosius_Head,Pawns_SP : 6 nameid(217,0,0,0,32,1,1,32,5,4)
                'failed to deserialize unknown class : size = 131 at br.BaseStream.Position=51
                '00,TextureFlipBook,154,253,EOS_Sound.Fx_Amb_Ship_Loop_Black_Ice,EndorSound
                _ExtraDataSize = &H4C

                IsSupported = True

            ' Same shape as the previous case, including 76 extra bytes. The one difference is a
            ' 20-entry second array instead of 16.
            Case GameId.MassEffectLE1_V684_L171, GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
                '.. \Mass Effect\Binaries\MassEffect1.exe 0x00FEC740
                '00,Material,688,260,M_Illusive_Man,Core : 2 nameid(175,0,0,0,32,1,1,32,5,2) nameid(40835)

                '.. \Mass Effect\Binaries\MassEffect1.exe 0x00FEC740
                '01,Material,688,351,Materials.Weapons.Assault_Rifle.Textures.T_AssaultRifle_D,Mluk34_AR : 1 nameid(217,0,0,0,32,1,1,32,5,3) nameid(41901) unk0/unk1=False

                _HasMaterialResourceParam1_24 = True
                _AfterMaterialResourceParam1_ByteCount = 4
                ' 20 entries, the largest Param2 size set anywhere in this constructor.
                _MaterialResourceParam2_ArraySize = 20

                _HasMaterialResourceStructureUnkInt32 = False

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                ' read some unknown bytes
                'failed to deserialize unknown class : size = 131 at br.BaseStream.Position=51
                _ExtraDataSize = 76

                IsSupported = True
            ' Param1_24 is on with 8 bytes after it and a 16-entry array, and both optional blocks
            ' are off. ExtraDataSize &H80 is 128, the largest extra size assigned here.
            Case GameId.Thief4_V721_L148
                '\THIEF\Binaries\Win64\THIEF.exe 0x00FC9230

                '00,Material,0,89,HUD.Weapons.T_Aim_Broadheadarrow,THIEF_HUD
                '02,Material,248,1183,Env.Shared.M_GlobeEnd_Base,THIEF_ENV : 5 nameid(103,0,0,0,32,1,1,32,5,6)

                _HasMaterialResourceParam1_24 = True

                _AfterMaterialResourceParam1_ByteCount = 8

                '00,140,0,Material,0,1848,Weapons.RibbonWeapons.Textures.T_RibBack_Normal,THIEF_WPN
                'DE AD C0 DE 30 00 00 00 00 00 00 00 10 00 00 00 01 00 00 00 05 00 00 00 01 00 00 00 01 00 01 00 01 00 00 00
                _MaterialResourceParam2_ArraySize = &H10 '16 entries exist

                _HasMaterialResourceStructureUnkInt32 = False

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                'failed to deserialize unknown class : size = 131 at br.BaseStream.Position=51
                _ExtraDataSize = &H80

                IsSupported = True
            ' Restates nearly the whole layout so the result no longer depends on which version
            ' tier ran. The mask, the main resource and both referenced-texture flags are on, and
            ' the optional resource is on without its reference map or Param4_24. The string
            ' array, reference map, Param1_24, StructureUnkInt32 and the second array are all off.
            Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                ' ..\Bioshock_Infinite\Binaries\Win64\BioshockInfinite.exe 0x0003C8FC
                ' 06,Material,730,89835,Textures.PerforatedChainLink.M_ChainLinkFence_Animated MaterialInstanceConstant : 1 nameid(92)
                _HasUnknownMaskInt32 = True
                _HasMaterialResource = True
                _HasReferencedTextures = True
                _HasOptionalReferencedTextures = True
                _HasMaterialResourceStructureUnkInt32 = False
                _HasOptionalMaterialResource = True
                _HasOptionalMaterialParameters = False
                _HasMaterialResourceStringArray = False
                _HasMaterialResourceReferenceMap = False
                _HasMaterialResourceParam1_24 = False
                _MaterialResourceParam2_ArraySize = 0

                'C8 00 05 00 01 00 00 00
                'FF FF 12 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF 00
                '12 FF FF FF XX FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF
                'FF FF FF FF FF FF FF FF 00 02 00 00 00 50 4B 03 04 14 00 00 08 08 00 46 18 CB 3A 00 00 00 00 00 00 00 00 00 00 00 00 00
                '00 00 00 00 00 00 00 00 FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF 03 00 00 00 FF FF 00 00

                _HasOptionalMaterialResourceReferenceMap = False
                _HasOptionalMaterialResourceParam4_24 = False
                ' In VB, Not binds more loosely than =, so this reads as Not (Platform = Switch).
                ' The result is True on every platform except Switch.
                IsSupported = Not profile.Platform = Platforms.Switch
            ' Both GameIds share 8 bytes after Param1, a 16-entry second array and
            ' StructureUnkInt32. Both optional blocks are turned off.
            Case GameId.SpecOps_V737_L22, GameId.SpecOps_V740_L26
                '..\SpecOps\LWG\Binaries\Win64\d3d11\SpecOpsTheLine.exe 0x000307A0
                '00,Material,744,14886,Templates\Solids\Doorway\MI_Door_Open,SpecOpsTheLine : 1 nameid(13,0,0,0,32,1,1,32,5,4)

                _AfterMaterialResourceParam1_ByteCount = 8
                _MaterialResourceParam2_ArraySize = 16

                _HasMaterialResourceStructureUnkInt32 = True

                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False

                '00,CheckBoxHelp3,Materials.MessageBoxes.MI_Icon_Light_UBI<Save>,Material : 0 nameid(37,0,0,0,32,1,1,32)//size =0x20
                '00,MaterialInstanceConstant_111,RegularEnemy.Materials.EnemySkin.M_Enemy_Skin,RegularEnemy : 2 nameid(96,0,0,0,32,1,1,32,5,4,0)//size =0x14
                IsSupported = True
            ' Sets only the byte count after Param1, to 5, and keeps every other value from the
            ' version pass.
            Case GameId.AliensCM_V787_L47
                '.. \Aliens_Colonial_Marines\Binaries\Win32\SEGame.exe 0x00D2FDC0
                '00,51,Material,780,22808,Bioshock_Characters.Effects.BS_Blood_x4_UberMaterial,Bioshock_Characters : 2 nameid(311,0,0,0,32,5)
                _AfterMaterialResourceParam1_ByteCount = 5

                IsSupported = True
                ' MaterialInstanceConstant_0 - Levels.Night_Claire.EndGame.girl.LavaLamp_fake_Levels.MasterMaterial.FX_Falling_Fire_Quad_Dark_Unlit 'BinkMaterialInstanceConstant_0.intro InterpActor'Bink_0.InterpGroupInst_0.Bink_0'
            Case GameId.XCom_EnemyUnknown_V845_L59, GameId.XCom_EnemyUnknown_V845_L64
                '00,Material,Texture,340,4107,Textures.buildings.daylight.vehicles.Lift_Vehicles_F,UnrealEngine : 1 nameid(35,0,0,0,32,1,1,32,5,4)
                'XComGame 732-545
                _AfterMaterialResourceParam1_ByteCount = 24
                ' These two GameIds use 24 bytes after Param1, 16 entries and StructureUnkInt32.
                ' The next case repeats exactly these three values for other GameIds.
                _MaterialResourceParam2_ArraySize = 16
                _HasMaterialResourceStructureUnkInt32 = True
                IsSupported = True
            ' Identical values to the case above. ArePropertiesEqual would report these two
            ' profiles equal if their version tiers also matched.
            Case GameId.XCom2_V845_L101_108, GameId.XCom2_V846_L108
                '00,Material,597,42,Core,MI_Smoke Smoke_B_MAT : 1 nameid(39,0,0,0,32,1,1,32,5,5)
                '"nameid(%i,0,0,0,32,1,1,32,%i,%i)
                _AfterMaterialResourceParam1_ByteCount = 24
                _MaterialResourceParam2_ArraySize = 16
                _HasMaterialResourceStructureUnkInt32 = True
                'XComGame 846-20 Or "127" WillBattles_Templar
                IsSupported = True
            ' Differs from the two cases above only by 32 bytes after Param1 instead of 24.
            Case GameId.XCom2WarOfTheChosen_V845_L120
                '00,Technical / Materials.M_Helix_Painted_Color,WOTC_MainMenu
                _AfterMaterialResourceParam1_ByteCount = 32

                _MaterialResourceParam2_ArraySize = 16
                _HasMaterialResourceStructureUnkInt32 = True
                IsSupported = True
            ' Replaces only ExtraDataSize, with 8. For a version from 853 up this lowers the 12
            ' set by the version pass.
            Case GameId.XcomB_Declassified_V849_L32795
                '08,16301,Material,32795,5199,XComEditorMaterials.ClickableProp,XcomB_Declassified : 3 nameid(83,83,0,0,32,1,1,32,5,2,C29B9C14,00000000,B293B306)
                'failed to deserialize unknown class : size = 8 at br.BaseStream.Position=80
                _ExtraDataSize = 8
                IsSupported = True
            ' All six GameIds, like the next two cases, change only the count after Param1, to 4.
            ' The optional switches and the 12 extra bytes of the version pass stay unchanged.
            Case GameId.LostPlanet3_V849_L85, GameId.LostPlanet3_V860_L89, GameId.LostPlanet3_V860_L91, GameId.LostPlanet3_V860_L94, GameId.LostPlanet3_V860_L97, GameId.LostPlanet3_V860_L98
                '  \BinariesShip\Win32\SEGame.exe 0x002B42B8
                '02,Material,862,226,Engine, LP3_ENG_WEA_PROJ_Disposable_Rifle : 1 nameid(85,0,0,0,32,1,1,32,5,5) nameid(280) null1=False
                '02,Material,1079,1793,Lost_Planet_3_Characters.Weapons.Small_Arms.Disposable_Rifle.LP3_WEA_Rifle_Disposable,Lost_Planet_3_Characters : 1 nameid(85,0,0,0,32,1,1,32,5,5,112,2,0,0,1) nameid(1793) null1=False
                'MaterialInstanceConstant_25 - Lost_Planet_3_Characters.Enemies.HudHailTex LostPlanet_HUD_Calltile_BeamMat
                _AfterMaterialResourceParam1_ByteCount = 4
                IsSupported = True
            ' Same single override as the case above: 4 bytes after Param1.
            Case GameId.Murdered_V860_L93
                '  \Binaries\Win32\SEGame.exe 0x002B42B8
                'MaterialInstanceConstant_19 - Rain_WetMtl MurderedRainProj : 0
                _AfterMaterialResourceParam1_ByteCount = 4
                IsSupported = True
            ' Same single override again: 4 bytes after Param1.
            Case GameId.AbyssOdyssey_V861_L0
                '  ..Win32_debug.exe 0x00D23230
                '00,Material,862,226,Engine, LP3_ENG_WEA_PROJ_Disposable_Rifle : 1 nameid(85,0,0,0,32,1,1,32,5,5) nameid(280) null1=False
                'Material_9 - MaterialEffect.EffectsLibrary.Materials.UE3toon_lines_Riley GoatsomeGame.FaceFX_Riley : 2 nameid(98,0,0,0,32,1,1,32,5,5,101,1,0,0,1) nameid(1121) null1=False
                _AfterMaterialResourceParam1_ByteCount = 4
                IsSupported = True
            ' Turns off StructureUnkInt32, the optional resource and the optional parameter Int32,
            ' but leaves HasOptionalMaterialParameters as the version pass set it. ExtraDataSize
            ' is &H10, which is 16.
            Case GameId.Batman4ArkhamKnight_V863_L32995
                '  E:\Batman_Arkham_Knight\Binaries\Win64\ShippingPCSSE_BmLauncher.exe 0x01A8D800(last offset uasset)

                '  E:\Batman_Arkham_Knight\Binaries\Win64\ShippingPCSSE_BmLauncher.exe 0x01A8DAF0(last offset uexp)
                '01,Materials.MetallicCorrosion1.MT_Metallic_Corrosion1_rust_Vyse_MT_Instance,BmGame, NamePackage : 1 nameid(477,0,0,0,32,1,1,32,5,2,210,1,0,0,0,0)
                '02,Mat,1439,Flycams3.MI_RplaecViewMat,flycams3 NamePackage : 1 nameid(477,0,0,0,32,1,1,32,5,2,36,11,0,0,0,0)

                _HasMaterialResourceStructureUnkInt32 = False
                _HasOptionalMaterialResource = False

                _HasOptionalMaterialParametersInt32 = False

                _ExtraDataSize = &H10 '16
                IsSupported = True
            ' Both optional blocks are off and the extra data is &H24, which is 36 bytes. The mask
            ' Int32 from the 858 tier is not touched.
            Case GameId.AHatInTime_V877_L5, GameId.AHatInTime_V881_L5, GameId.AHatInTime_V882_L5, GameId.AHatInTime_V884_L5
                'Material_16 - Toys.Oscillator.Oscillator_Override_1 A_Hat_In_Time : 0 nameid(72,0,0,64,64,1,1,64,5,0,0,0,0,0,0,0,0)
                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False
                _ExtraDataSize = &H24

                IsSupported = True
            ' No layout override. Support follows the platform test, True everywhere except
            ' Switch.
            Case GameId.AHatInTime_V885_L5
                '.. %ApplicationData%\Unreal Engine\Engine\Saved\AshesToAshes\WorkingCopy\Android\ddc_7_1_1_ue5.0.ddp
                IsSupported = Not profile.Platform = Platforms.Switch
            ' Same platform rule as the case above, with no layout change.
            Case GameId.Outlast2_V882_L200
                '...\Outlast2\Engine\Saved/Shader\Metal_SM5\ShaderArchive-Engine-Metal_SM5.ushaderbytecode
                '00,Material_0,Particles.Materials.M_P_Bomb_Sprite_TopDown NamePackage : 2 nameid(57,0,0,0,32,1,1,32,5,0)
                IsSupported = Not profile.Platform = Platforms.Switch
            ' No layout override and never supported.
            Case GameId.Outlast2_V882_L66
                'VER4: ..\Outlast2\Outlast2.exe 0x099E8084
                '00,Material_0,Graphs.VFX.Graphs.Emission.BloodSplatter_Cylinder 3DVision : 9 nameid(60,0,0,0,32,1,1,32,5,0,0,0,0)
                IsSupported = False
            ' Later GameIds of the same family as the earlier case add 4 bytes after Param1 and
            ' grow the extra data from 36 to &H28, which is 40 bytes.
            Case GameId.AHatInTime_V888_L5, GameId.AHatInTime_V889_L5, GameId.AHatInTime_V893_L5
                'Material_15 - Toys.Oscillator.Oscillator_Killarea A_Hat_In_Time : 0 nameid(75,0,0,64,64,1,1,64,5,1,0,0,0,0,0,0,0)
                _HasOptionalMaterialResource = False
                _HasOptionalMaterialParameters = False
                _AfterMaterialResourceParam1_ByteCount = 4 '00,Material_0,Chapter.Level.Textures.Goals.Goal.T_SA_RED_EXCLMRK_INST A_Hat_In_Time : 0 nameid(87,0,0,64,64,1,1,64,5,1,0,0,0)
                _ExtraDataSize = &H28

                IsSupported = True
            ' Clears the mask Int32. For a FileVersion of 858 or more this undoes the version
            ' pass. Below 858 the flag is already False and the line changes nothing. The extra
            ' data becomes 4 bytes.
            Case GameId.RememberMe_V832_L21, GameId.RememberMe_V893_L21
                ' .. \Remember Me\Binaries\Win32\Life.exe  0x00223AE0
                ' 02,4006,Material,685,708,Character.Models.FinnSkin,Character : 4 nameid(82,0,0,0,32,4) nameid(1608)
                ' "/Game/05_SET/PROPS/quest_board_pieces/One/Materials/M_Letter"

                _HasUnknownMaskInt32 = False

                _ExtraDataSize = 4 'read some unknown bytes

                IsSupported = True
            ' Only clears the mask Int32, with the same effect as in the case above.
            Case GameId.BorderlandsTheHandSomeCollection_V884_L46
                '  \Binaries\Win32\Borderlands2.exe
                '01,Material,869,10715,GD_Impound_Skags.M_Combat_GraveYard_Skag_Head,GD_Impound_Skags : 2 nameid(86,0,0,0,32,1,1,32,5,4)
                _HasUnknownMaskInt32 = False
                IsSupported = True
            ' Only clears the mask Int32. The 12-byte sizes from the 853 tier, if reached, remain.
            Case GameId.Borderlands2VR_V895_L46_OverrideV832
                ' \Win64\Borderlands2VR.exe 0x019a76cc
                '00,Material,829,163149,GD_ArenaBoss_VaultMonster_Destroyable.M_Minecart,GD_ArenaBoss_VaultMonster : 2 nameid(101,0,0,0,32,1,1,32,5,4,0,0,0,0,0,0)
                '00,Plant_AlpineFlowers,FoliageType_1016 InteractiveFoliageActor_0, A_WillowEnd_IFO_FoliageTypes : 0 nameid(168,0,0,0,32,1,1,32,5,4,0,0,0,0,0,0)//size = 0x14
                _HasUnknownMaskInt32 = False
                IsSupported = True
            ' Unlisted GameIds keep the version-derived layout unchanged and are reported
            ' supported.
            Case Else
                ' ignore unknown games
                IsSupported = True
        End Select
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Each property below returns its backing field and computes nothing. A value read here is the
    ''' last assignment made in the constructor, or False or 0 if no pass touched it.
    ''' </summary>
    Public ReadOnly Property HasUnknownMaskInt32 As Boolean Implements IMaterialProfile.HasUnknownMaskInt32
        Get
            Return _HasUnknownMaskInt32
        End Get
    End Property
    ''' <summary>
    ''' Forced True by two game cases, set by the 858 tier, and cleared by three game cases.
    ''' </summary>
    Private _HasUnknownMaskInt32 As Boolean

    Public ReadOnly Property HasMaterialResource As Boolean Implements IMaterialProfile.HasMaterialResource
        Get
            Return _HasMaterialResource
        End Get
    End Property
    Private _HasMaterialResource As Boolean

    Public ReadOnly Property HasReferencedTextures As Boolean Implements IMaterialProfile.HasReferencedTextures
        Get
            Return _HasReferencedTextures
        End Get
    End Property
    Private _HasReferencedTextures As Boolean

    Public ReadOnly Property HasOptionalMaterialResource As Boolean Implements IMaterialProfile.HasOptionalMaterialResource
        Get
            Return _HasOptionalMaterialResource
        End Get
    End Property
    Private _HasOptionalMaterialResource As Boolean

    Public ReadOnly Property HasOptionalMaterialParameters As Boolean Implements IMaterialProfile.HasOptionalMaterialParameters
        Get
            Return _HasOptionalMaterialParameters
        End Get
    End Property
    Private _HasOptionalMaterialParameters As Boolean

    Public ReadOnly Property ExtraDataSize As Int32 Implements IMaterialProfile.ExtraDataSize
        Get
            Return _ExtraDataSize
        End Get
    End Property
    ''' <summary>
    ''' Byte count that is 0 unless a tier or case sets it. Values assigned in the constructor range
    ''' from 4 to 128.
    ''' </summary>
    Private _ExtraDataSize As Int32

    Public ReadOnly Property HasMaterialResourceStructureUnkInt32 As Boolean Implements IMaterialProfile.HasMaterialResourceStructureUnkInt32
        Get
            Return _HasMaterialResourceStructureUnkInt32
        End Get
    End Property
    Private _HasMaterialResourceStructureUnkInt32 As Boolean

    Public ReadOnly Property HasOptionalMaterialResourceStringArray2 As Boolean Implements IMaterialProfile.HasOptionalMaterialResourceStringArray2
        Get
            Return _HasOptionalMaterialResourceStringArray2
        End Get
    End Property
    Private _HasOptionalMaterialResourceStringArray2 As Boolean

    Public ReadOnly Property OptionalMaterialResourceByteCount As Int32 Implements IMaterialProfile.OptionalMaterialResourceByteCount
        Get
            Return _OptionalMaterialResourceByteCount
        End Get
    End Property
    ''' <summary>
    ''' Non-zero only for versions from 853 up (12) and for two game cases (36).
    ''' </summary>
    Private _OptionalMaterialResourceByteCount As Int32

    Public ReadOnly Property HasOptionalMaterialParametersInt32 As Boolean Implements IMaterialProfile.HasOptionalMaterialParametersInt32
        Get
            Return _HasOptionalMaterialParametersInt32
        End Get
    End Property
    Private _HasOptionalMaterialParametersInt32 As Boolean

    Public ReadOnly Property HasOptionalMaterialParametersParam5_24 As Boolean Implements IMaterialProfile.HasOptionalMaterialParametersParam5_24
        Get
            Return _HasOptionalMaterialParametersParam5_24
        End Get
    End Property
    Private _HasOptionalMaterialParametersParam5_24 As Boolean

    Public ReadOnly Property AfterMaterialResourceParam1_ByteCount As Int32 Implements IMaterialProfile.AfterMaterialResourceParam1_ByteCount
        Get
            Return _AfterMaterialResourceParam1_ByteCount
        End Get
    End Property
    ''' <summary>
    ''' Values assigned in the constructor run from 0 to 32. Game cases replace the tier values 12
    ''' and 16 with 4, 5, 8, 20, 24 or 32.
    ''' </summary>
    Private _AfterMaterialResourceParam1_ByteCount As Int32

    Public ReadOnly Property HasMaterialResourceStringArray As Boolean Implements IMaterialProfile.HasMaterialResourceStringArray
        Get
            Return _HasMaterialResourceStringArray
        End Get
    End Property
    Private _HasMaterialResourceStringArray As Boolean

    Public ReadOnly Property HasMaterialResourceReferenceMap As Boolean Implements IMaterialProfile.HasMaterialResourceReferenceMap
        Get
            Return _HasMaterialResourceReferenceMap
        End Get
    End Property
    Private _HasMaterialResourceReferenceMap As Boolean

    Public ReadOnly Property HasMaterialResourceParam1_24 As Boolean Implements IMaterialProfile.HasMaterialResourceParam1_24
        Get
            Return _HasMaterialResourceParam1_24
        End Get
    End Property
    Private _HasMaterialResourceParam1_24 As Boolean

    Public ReadOnly Property HasOptionalMaterialResourceReferenceMap As Boolean Implements IMaterialProfile.HasOptionalMaterialResourceReferenceMap
        Get
            Return _HasOptionalMaterialResourceReferenceMap
        End Get
    End Property
    Private _HasOptionalMaterialResourceReferenceMap As Boolean

    Public ReadOnly Property HasOptionalMaterialResourceParam4_24 As Boolean Implements IMaterialProfile.HasOptionalMaterialResourceParam4_24
        Get
            Return _HasOptionalMaterialResourceParam4_24
        End Get
    End Property
    Private _HasOptionalMaterialResourceParam4_24 As Boolean

    Public ReadOnly Property HasLegacyMaterialExpressions As Boolean Implements IMaterialProfile.HasLegacyMaterialExpressions
        Get
            Return _HasLegacyMaterialExpressions
        End Get
    End Property
    Private _HasLegacyMaterialExpressions As Boolean

    Public ReadOnly Property HasMaterialExpressionWithStrings As Boolean Implements IMaterialProfile.HasMaterialExpressionWithStrings
        Get
            Return _HasMaterialExpressionWithStrings
        End Get
    End Property
    Private _HasMaterialExpressionWithStrings As Boolean

    Public ReadOnly Property MaterialResourceParam2_ArraySize As Int32 Implements IMaterialProfile.MaterialResourceParam2_ArraySize
        Get
            Return _MaterialResourceParam2_ArraySize
        End Get
    End Property
    ''' <summary>
    ''' Entry count, not a byte count. The constructor assigns 0, 12, 16 or 20.
    ''' </summary>
    Private _MaterialResourceParam2_ArraySize As Int32

    Public ReadOnly Property OptionalMaterialResourceParam6_ArraySize As Int32 Implements IMaterialProfile.OptionalMaterialResourceParam6_ArraySize
        Get
            Return _OptionalMaterialResourceParam6_ArraySize
        End Get
    End Property
    ''' <summary>
    ''' Starts at 16 and is lowered to 12 by the 394–461 tier, the sub-tier below 507 and one game
    ''' case.
    ''' </summary>
    Private _OptionalMaterialResourceParam6_ArraySize As Int32

    Public ReadOnly Property OptionalMaterialParametersByteCount As Int32 Implements IMaterialProfile.OptionalMaterialParametersByteCount
        Get
            Return _OptionalMaterialParametersByteCount
        End Get
    End Property
    ''' <summary>
    ''' 0 unless set. Assigned values are 4, 8, 16, 20 and 52.
    ''' </summary>
    Private _OptionalMaterialParametersByteCount As Int32

    Public ReadOnly Property ExtraExpressionCollectionCount As Int32 Implements IMaterialProfile.ExtraExpressionCollectionCount
        Get
            Return _ExtraExpressionCollectionCount
        End Get
    End Property
    ''' <summary>
    ''' 0 for most profiles. Set to 1 by one game case and to 3 by two others.
    ''' </summary>
    Private _ExtraExpressionCollectionCount As Int32

    Public ReadOnly Property HasOptionalLegacyMaterialExpressions As Boolean Implements IMaterialProfile.HasOptionalLegacyMaterialExpressions
        Get
            Return _HasOptionalLegacyMaterialExpressions
        End Get
    End Property
    Private _HasOptionalLegacyMaterialExpressions As Boolean

    Public ReadOnly Property HasOptionalReferencedTextures As Boolean Implements IMaterialProfile.HasOptionalReferencedTextures
        Get
            Return _HasOptionalReferencedTextures
        End Get
    End Property
    Private _HasOptionalReferencedTextures As Boolean

    Public ReadOnly Property LegacyMaterialExpressionsExtraByteCount As Int32 Implements IMaterialProfile.LegacyMaterialExpressionsExtraByteCount
        Get
            Return _LegacyMaterialExpressionsExtraByteCount
        End Get
    End Property
    ''' <summary>
    ''' 0 unless one of three game cases sets 4 or 8.
    ''' </summary>
    Private _LegacyMaterialExpressionsExtraByteCount As Int32

    Public ReadOnly Property AfterExpressionCollectionExtra2ByteCount As Int32 Implements IMaterialProfile.AfterExpressionCollectionExtra2ByteCount
        Get
            Return _AfterExpressionCollectionExtra2ByteCount
        End Get
    End Property
    ''' <summary>
    ''' Non-zero only for the one game case that sets it to 20.
    ''' </summary>
    Private _AfterExpressionCollectionExtra2ByteCount As Int32

    Public ReadOnly Property LegacyMaterialExpressionTimeExtraByteCount As Int32 Implements IMaterialProfile.LegacyMaterialExpressionTimeExtraByteCount
        Get
            Return _LegacyMaterialExpressionTimeExtraByteCount
        End Get
    End Property
    ''' <summary>
    ''' Set to 8 by two game cases. A third assigns 0 explicitly.
    ''' </summary>
    Private _LegacyMaterialExpressionTimeExtraByteCount As Int32

#End Region
#Region "Methods"

    ''' <summary>
    ''' Returns True only when every one of the 28 material values matches. IsSupported and anything
    ''' else held by ProfileBase are not compared here.
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(ByVal other As IProfile) As Boolean

        ' DirectCast does not convert. Another profile type that does not implement
        ' IMaterialProfile throws InvalidCastException. A Nothing argument casts to Nothing, and
        ' the first property read then throws NullReferenceException.
        Dim profile = DirectCast(other, IMaterialProfile)

        ' Each clause "Not a <> b" is the same as a = b. AndAlso stops at the first mismatch, so
        ' two profiles that differ only in ExtraDataSize are checked all the way to the last line
        ' before False is returned.
        Return Not HasUnknownMaskInt32 <> profile.HasUnknownMaskInt32 AndAlso
            Not HasMaterialResource <> profile.HasMaterialResource AndAlso
            Not HasReferencedTextures <> profile.HasReferencedTextures AndAlso
            Not HasOptionalMaterialResource <> profile.HasOptionalMaterialResource AndAlso
            Not HasOptionalMaterialParameters <> profile.HasOptionalMaterialParameters AndAlso
            Not HasMaterialResourceStructureUnkInt32 <> profile.HasMaterialResourceStructureUnkInt32 AndAlso
            Not HasOptionalMaterialResourceStringArray2 <> profile.HasOptionalMaterialResourceStringArray2 AndAlso
            Not OptionalMaterialResourceByteCount <> profile.OptionalMaterialResourceByteCount AndAlso
            Not HasOptionalMaterialParametersInt32 <> profile.HasOptionalMaterialParametersInt32 AndAlso
            Not HasOptionalMaterialParametersParam5_24 <> profile.HasOptionalMaterialParametersParam5_24 AndAlso
            Not AfterMaterialResourceParam1_ByteCount <> profile.AfterMaterialResourceParam1_ByteCount AndAlso
            Not HasMaterialResourceStringArray <> profile.HasMaterialResourceStringArray AndAlso
            Not HasMaterialResourceReferenceMap <> profile.HasMaterialResourceReferenceMap AndAlso
            Not HasMaterialResourceParam1_24 <> profile.HasMaterialResourceParam1_24 AndAlso
            Not MaterialResourceParam2_ArraySize <> profile.MaterialResourceParam2_ArraySize AndAlso
            Not HasOptionalMaterialResourceReferenceMap <> profile.HasOptionalMaterialResourceReferenceMap AndAlso
            Not HasOptionalMaterialResourceParam4_24 <> profile.HasOptionalMaterialResourceParam4_24 AndAlso
            Not HasLegacyMaterialExpressions <> profile.HasLegacyMaterialExpressions AndAlso
            Not HasMaterialExpressionWithStrings <> profile.HasMaterialExpressionWithStrings AndAlso
            Not OptionalMaterialResourceParam6_ArraySize <> profile.OptionalMaterialResourceParam6_ArraySize AndAlso
            Not OptionalMaterialParametersByteCount <> profile.OptionalMaterialParametersByteCount AndAlso
            Not ExtraExpressionCollectionCount <> profile.ExtraExpressionCollectionCount AndAlso
            Not HasOptionalLegacyMaterialExpressions <> profile.HasOptionalLegacyMaterialExpressions AndAlso
            Not HasOptionalReferencedTextures <> profile.HasOptionalReferencedTextures AndAlso
            Not LegacyMaterialExpressionsExtraByteCount <> profile.LegacyMaterialExpressionsExtraByteCount AndAlso
            Not LegacyMaterialExpressionTimeExtraByteCount <> profile.LegacyMaterialExpressionTimeExtraByteCount AndAlso
            Not AfterExpressionCollectionExtra2ByteCount <> profile.AfterExpressionCollectionExtra2ByteCount AndAlso
            Not ExtraDataSize <> profile.ExtraDataSize
    End Function

#End Region

End Class
End Namespace
