Imports UPK.Utils.GameProfiles

Namespace PackageProfiles.Meshes
''' <summary>
''' Decides whether binormals are stored in a vertex and whether IsPosFirst applies, first by file
''' version, then by game id.
''' </summary>
Public Class FGPUVertProfile : Inherits ProfileBase : Implements IFGPUVertProfile

    Public Sub New(profile As PackageProfileId)
        MyBase.New(profile, "FGPUVert")

        ' Below 494 binormals are stored. From 494 on the flag stays False, and no game case
        ' changes it.
        If profile.FileVersion < 494 Then
            ' Component
            '.. \BioShock\Binaries\Win32\BioShock.exe 0x0075B448
            '00,StaticMesh,2069,15224360,Museum.Sounds.Cue_FoodCart,BioShock,80
            _HasBinormals = True
        End If

        ' Below 592 IsPosFirst is set by version. This includes everything below 494, so the
        ' oldest files get both flags.
        If profile.FileVersion < 592 Then
            ' AVA's last update was 14/07/11 (version 447)
            ' Normal, Binormal, Tangent, UV

            ' UE3 started with 241 in 2004
            ' v16

            ' UT version 142
            ' Normal, Tangent, Binormal
            ' SVN: UT3notExpired_v2503\Development\Inc\UnSkeletalMeshComponent.h
            ' FMeshUVFloat TextureCoordinates;
            ' FPackedNormal TangentX,
            ' TangentZ;

            ' Mirrow's Edge
            ' .. \MirrorsEdge \Binaries\Win32\MirrorsEdge.exe 0x011F71A8
            '00,StaticMesh,869,533425,Env_HB.Arch.SM_Pillar.SM_Pillar_Sub_002,HB
            '00,StaticMesh,869,15299609,Env_HB.Rooftops.SM_Env_HB_Rooftops_001,HB

            ' BioShock 2
            ' .. \BioShock_2_~Beta~\Binaries\BioShock2.exe 0x00BAD8F8
            '00,StaticMesh,959,2421708,Dev_City.SM.SM_City_Rubble_B,Dev_City,0

            ' Bioshock Infinate
            ' .. \1.exe 0x0023C9D0
            '06,StaticMesh,681,18949,CityExterior.SM.SM_Assembly_Blimp_Chain_Rope_D01,CityExterior
            ' ..{BS3PC: VER1} BioShockInfineteWinV731C.dmp 0x0023C9D0
            ' (M)FaceFXAnimSet v304, Cue_Subtitle_Female_a v617

            ' PS3 Force Unleashed (VER3)
            ' .. 1.exe
            '06,StaticMesh,769,616917,LevelArt.SM_MNT_Rock020,LevelArt
            _IsPosFirst = True
        End If

        ' IsSupported
        ' Internal IsSupported, starts with false, games version need to opt-in
        IsSupported = False

        ' The cases only turn IsPosFirst on and never clear the version value. Every case assigns
        ' IsSupported, and ids without a case are supported.
        Select Case profile.GameId

            ' Unsupported. Both flags keep their version values.
            Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                ' \Binaries\x32\offline_launcher.exe
                '00,Material,456,24,Textures.logo.logo_c,Textures
                IsSupported = False
            Case GameId.CrimeCraft_V576_L5
                ' \Binaries\x32\CrimeCraft.exe 0x010259B8
                ' 02,42124,Texture2D,576,5,AnimallA.HD.Bear_and_mammoth_animals_textures.Bear_Brown_D_With_Alpha,AnimallA.HD.Bear_and_mammoth_animals_textures\Textures.upk : 0
                IsSupported = False
            Case GameId.Frontlines_V433_L52, GameId.Frontlines_V576_L100
                ' .. \Frontlines\Binaries\Win32\FrontlinesUE3.exe 0x00043D00
                ' 06,1679,Texture2D,432,52,FPSFoliage.Tex.t_bush_APC_02,FPSFoliage(Apache, Conak)
                IsSupported = False
            Case GameId.Guilty_V868_L2
                IsSupported = False
            ' Sets IsPosFirst whatever the file version, so files at 592 and later also get it.
            Case GameId.Transformers_V846_L181_OverrideV566
                ' Is based on VER4
                ' .. \Transformers_Fall_of_Cybertron_Demo\Binaries\Cybertron.exe 0x00628AC0
                '06,42036,Texture2D,517,1,Ship_Props_03.Textures.HullPaint.Ship_Props_03_Hull_NRML,Ship_Props_03 : 0
                _IsPosFirst = True

                IsSupported = True
            ' Both ids get IsPosFirst regardless of the file version.
            Case GameId.Borderlands_V595_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
                ' ..\Borderlands_2_C~Beta~\Binaries\ORB.exe\ 0x00B637F0
                '00,3392,StaticMeshActor,5.82.58,64651,GD_Ma_DLC_Garage_01.Common.GD_Ma_DLC_Garage_shack_Back,GD_Ma_DLC_Garage_01 [Engine]
                _IsPosFirst = True

                IsSupported = True
            Case Else
                ' ignore unknown games
                IsSupported = True
        End Select

    End Sub

#Region "Properties"

    Public ReadOnly Property HasBinormals As Boolean Implements IFGPUVertProfile.HasBinormals
        Get
            Return _HasBinormals
        End Get
    End Property
    Private _HasBinormals As Boolean

    Public ReadOnly Property IsPosFirst As Boolean Implements IFGPUVertProfile.IsPosFirst
        Get
            Return _IsPosFirst
        End Get
    End Property
    Private _IsPosFirst As Boolean

#End Region
#Region "Methods"

    ''' <summary>
    ''' Compares the properties of one profile to another False indicates a change
    ''' Useful for comparing 2 profiles per version of something to create a combined profile.
    ''' </summary>
    ''' <param name="other">
    ''' The other profile.
    ''' </param>
    ''' <returns>
    ''' True if all property values are equal; otherwise, False.
    ''' </returns>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean

        ' DirectCast throws if other is not an IFGPUVertProfile.
        Dim profile = DirectCast(other, IFGPUVertProfile)

        ' Both fields must match. A new property has to be added here as well.
        Return Not profile.HasBinormals <> HasBinormals AndAlso
            Not profile.IsPosFirst <> IsPosFirst

    End Function

#End Region

End Class
End Namespace
