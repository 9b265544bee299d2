' Builds, from a PackageProfileId, the layout flags and counts for the "FStaticMeshLODModel"
' profile, and reports whether the profile is supported. The constructor works in three passes. It
' first derives a format version and default flags from file-version thresholds. It then overrides
' individual values per GameId. Finally it marks every file version below 466 as unsupported. All
' values are fixed once New returns and are only read back through the read-only properties.
' ArePropertiesEqual compares two such profiles value by value.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace PackageProfiles.Meshes

    ''' <summary>
    ''' Every private field is written only inside New, so an instance never changes after
    ''' construction and can be shared between readers.
    ''' </summary>
    Public Class FStaticMeshLODModelProfile
        Inherits ProfileBase
        Implements IFStaticMeshLODModelProfile

        ''' <summary>
        ''' Holds 1 to 4 from the file-version ladder; the Mortal Kombat and Injustice cases then
        ''' force it to 3.
        ''' </summary>
        Private _Version As Integer
        Private _HasColorStream As Boolean
        Private _HasShadowVolumeStream As Boolean
        Private _HasEdges As Boolean
        Private _HasIndices2 As Boolean
        Private _HasIndices3 As Boolean
        Private _IgnoreFByteBulkDataElementCount As Boolean
        Private _HasFTRMeshUnkStream As Boolean
        ''' <summary>
        ''' Only the Transformers cases set this to a non-zero value (1 or 2); every other profile
        ''' keeps the default 0.
        ''' </summary>
        Private _AfterIndicesInt32Count As Integer
        Private _HasInt32BeforeIndices As Boolean
        Private _HasInt32BeforeIndices3 As Boolean
        Private _HasShadowVolumeStreamAfterVertexStream As Boolean
        Private _HasMKNormalStream As Boolean
        Private _HasMKNormalStreamBinormals As Boolean
        ''' <summary>
        ''' Set to 24 only for the two AHatInTime ids; for every other profile it stays 0.
        ''' </summary>
        Private _AfterIndices3UnknownByteCount As Integer
        Private _HasUnk128Int32BulkArray As Boolean


#Region "CONSTRUCTOR / DESTRUCTOR"
        ''' <summary>
        ''' The order of steps matters. Version thresholds set the defaults first, the GameId cases
        ''' then overwrite them, and the final file-version check runs last so that it can overrule
        ''' any case that set IsSupported to True.
        ''' </summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshLODModel")

            ' INIT
            Me._HasIndices2 = True

            ' VERSIONS
            If (profile.FileVersion >= 472) Then
                Me._Version = 4
            ElseIf (profile.FileVersion >= 466) Then
                Me._Version = 3
            ElseIf (profile.FileVersion >= 364) Then
                Me._Version = 2
            Else
                Me._Version = 1
            End If

            ' The color stream is set only when Version is 4; below 615 the flag keeps its default
            ' False unless a game case sets it.
            If (profile.FileVersion >= 615) Then
                If (Me.Version = 4) Then
                    Me._HasColorStream = True
                Else
                    Me._HasColorStream = False
                End If
            End If

            ' Below 686, the shadow volume stream is set for Version 4 and cleared for Version 3,
            ' while Versions 1 and 2 keep False. Edges are enabled for every version in this
            ' range. For example, file version 600 gives Version 4 with a shadow volume stream and
            ' edges but no color stream, whereas 868 gives color and Indices3 but no shadow volume
            ' stream or edges.
            If (profile.FileVersion < 686) Then
                If (Me.Version = 4) Then
                    Me._HasShadowVolumeStream = True
                ElseIf (Me.Version = 3) Then
                    Me._HasShadowVolumeStream = False
                End If

                Me._HasEdges = True
            End If

            If (profile.FileVersion >= 841) Then
                Me._HasIndices3 = True
            End If

            ' Starts as False so that each case below must set support itself; only the explicit
            ' unsupported cases leave it False.
            Me.IsSupported = False

            ' The match is on the exact GameId. Any game not listed reaches Case Else and keeps
            ' the flags derived from its file version.
            Select Case profile.GameId
                Case GameId.AHatInTime_V888_L5,
                     GameId.AHatInTime_V893_L5
                    ' This is the only case that gives AfterIndices3UnknownByteCount a non-zero
                    ' value.
                    Me._AfterIndices3UnknownByteCount = 24
                    Me._IgnoreFByteBulkDataElementCount = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Chivalry_V831_L0,
                     GameId.Chivalry_V852_L0
                    Me._IgnoreFByteBulkDataElementCount = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.LostPlanet3_V636_L51,
                     GameId.LostPlanet3_V860_L89,
                     GameId.LostPlanet3_V860_L97,
                     GameId.LostPlanet3_V860_L98
                    Me._IgnoreFByteBulkDataElementCount = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.MondayNightCombat_V628_L0,
                     GameId.MondayNightCombat_V631_L0
                    Me._IgnoreFByteBulkDataElementCount = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.TurningPoint_V511_L364
                    Me._IgnoreFByteBulkDataElementCount = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Fury_V407_L26,
                     GameId.Fury_V407_L36
                    Me.IsSupported = False
                    Exit Select

                Case GameId.Huxley_V491_L13_16,
                     GameId.Huxley_V496_L16,
                     GameId.Huxley_V496_L17_21,
                     GameId.Huxley_V496_L22_23
                    Me.IsSupported = False
                    Exit Select

                Case GameId.APB_V547_L31,
                     GameId.APB_V547_L32
                    Me.IsSupported = False
                    Exit Select

                Case GameId.TLR_V507_L11
                    Me.IsSupported = False
                    Exit Select

                Case GameId.A51_V377_L25
                    Me.IsSupported = False
                    Exit Select

                Case GameId.AVA_V451_L52,
                     GameId.AVA_V451_L53
                    Me.IsSupported = False
                    Exit Select

                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30,
                     GameId.MK_MortalKombatKompleteEdition_V472_L46
                    ' Version is forced to 3 whatever the ladder produced. The final check below
                    ' still tests profile.FileVersion rather than Version, so a profile with a
                    ' file version under 466 ends up unsupported even after this case sets
                    ' IsSupported to True.
                    Me._Version = 3
                    Me._HasShadowVolumeStreamAfterVertexStream = True
                    Me._HasShadowVolumeStream = False
                    Me._HasMKNormalStream = True
                    Me._HasColorStream = False
                    Me._HasMKNormalStreamBinormals = True
                    Me.IsSupported = True

                Case GameId.MK_Injustice_V573_L49
                    Me._Version = 3
                    Me._HasShadowVolumeStreamAfterVertexStream = True
                    Me._HasShadowVolumeStream = False
                    Me._HasMKNormalStream = True
                    Me._HasColorStream = False
                    Me._HasMKNormalStreamBinormals = False
                    Me.IsSupported = True

                Case GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                     GameId.MortalKombat11_v769L157
                    Me._Version = 3
                    Me._HasShadowVolumeStreamAfterVertexStream = True
                    Me._HasShadowVolumeStream = False
                    Me._HasMKNormalStream = True
                    Me._HasColorStream = True
                    Me._HasMKNormalStreamBinormals = False
                    Me.IsSupported = True

                ' These values are written explicitly because the threshold passes above may
                ' already have set them to True, depending on the file version.
                Case GameId.Borderlands_V584_L57,
                     GameId.Borderlands_V584_L58,
                     GameId.Borderlands_V595_L58,
                     GameId.BorderlandsGOTY_V594_L58_OverrideV584
                    Me._HasColorStream = False
                    Me._HasShadowVolumeStream = False
                    Me._HasIndices2 = False
                    Me._AfterIndicesInt32Count = 0
                    Me._HasEdges = False
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                ' Only the index-buffer flags are cleared here; the color, shadow volume and edge
                ' flags keep their values from the version thresholds.
                Case GameId.Borderlands2_V832_L46,
                     GameId.Borderlands2VR_V895_L46_OverrideV832
                    Me._HasIndices2 = False
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                Case GameId.Transformers_V511_L39
                    ' The four Transformers cases differ in the unknown stream, the color and
                    ' shadow volume streams, the edges and the trailing Int32 count (0, 1, 1 and 2
                    ' in case order), and each one writes all of these flags explicitly.
                    Me._HasFTRMeshUnkStream = False
                    Me._HasColorStream = False
                    Me._HasShadowVolumeStream = False
                    Me._AfterIndicesInt32Count = 0
                    Me._HasEdges = True
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                Case GameId.Transformers_V511_L144,
                     GameId.Transformers_V511_L145
                    Me._HasFTRMeshUnkStream = True
                    Me._HasColorStream = False
                    Me._HasShadowVolumeStream = True
                    Me._AfterIndicesInt32Count = 1
                    Me._HasEdges = True
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                Case GameId.Transformers_V537_L174
                    Me._HasFTRMeshUnkStream = True
                    Me._HasColorStream = True
                    Me._HasShadowVolumeStream = False
                    Me._AfterIndicesInt32Count = 1
                    Me._HasEdges = False
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                Case GameId.Transformers_V846_L181_OverrideV566
                    Me._HasFTRMeshUnkStream = True
                    Me._HasColorStream = True
                    Me._HasShadowVolumeStream = False
                    Me._AfterIndicesInt32Count = 2
                    Me._HasEdges = False
                    Me._HasIndices3 = False
                    Me.IsSupported = True

                Case GameId.MOH2010_V581_L58
                    Me.IsSupported = False
                    Exit Select

                Case GameId.GoWU_V835_L56
                    Me.IsSupported = False
                    Exit Select

                Case GameId.Dust514_V708_L35
                    Me.IsSupported = False
                    Exit Select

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
                     GameId.Batman3Gangland_V806_L102,
                     GameId.Batman3ArkhamOriginsOnline_V807_L104
                    ' All of these Batman ids share one override; Batman4 below additionally
                    ' enables the Int32 before Indices3.
                    Me._HasInt32BeforeIndices = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Batman4ArkhamKnight_V863_L32995
                    Me._HasInt32BeforeIndices = True
                    Me._HasInt32BeforeIndices3 = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.TomClancyEndWar_V329_L0
                    Me.IsSupported = False
                    Exit Select

                Case GameId.AlphaProtocol_V539_L91
                    ' This is the only case that enables HasUnk128Int32BulkArray.
                    Me._HasUnk128Int32BulkArray = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.XCom2_V845_L101_108,
                     GameId.XCom2WarOfTheChosen_V845_L120
                    Me.IsSupported = False
                    Exit Select


                Case GameId.XcomB_Declassified_V849_L32795
                    Me.IsSupported = True
                    Exit Select

                ' Unlisted games count as supported and keep every value from the version
                ' thresholds unchanged.
                Case Else
                    Me.IsSupported = True
            End Select

            ' This check runs after the Select and so overrides any case: every file version below
            ' 466 is reported as unsupported, with 0 and 466 passed to
            ' SetUnsupportedProfileMessageVersionRange.
            If (profile.FileVersion < 466) Then
                Me.IsSupported = False
                Me.SetUnsupportedProfileMessageVersionRange(0, 466)
            End If
        End Sub
#End Region

#Region "METHODS"
        ''' <summary>
        ''' DirectCast throws InvalidCastException if other does not implement
        ''' IFStaticMeshLODModelProfile. The method returns False at the first differing value and
        ''' compares all sixteen values held in fields, so any field added to the class also needs a
        ''' comparison here.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim _other As IFStaticMeshLODModelProfile = DirectCast(other, IFStaticMeshLODModelProfile)

            ' Version is compared first; because the game cases can override it, two profiles with
            ' equal file versions may still differ here.
            If (_other.Version <> Me.Version) Then Return False

            If (_other.HasColorStream <> Me.HasColorStream) Then Return False
            If (_other.HasShadowVolumeStream <> Me.HasShadowVolumeStream) Then Return False
            If (_other.HasEdges <> Me.HasEdges) Then Return False
            If (_other.HasIndices2 <> Me.HasIndices2) Then Return False
            If (_other.HasIndices3 <> Me.HasIndices3) Then Return False
            If (_other.IgnoreFByteBulkDataElementCount <> Me.IgnoreFByteBulkDataElementCount) Then Return False

            If (_other.HasFTRMeshUnkStream <> Me.HasFTRMeshUnkStream) Then Return False
            If (_other.AfterIndicesInt32Count <> Me.AfterIndicesInt32Count) Then Return False
            If (_other.HasInt32BeforeIndices <> Me.HasInt32BeforeIndices) Then Return False
            If (_other.HasInt32BeforeIndices3 <> Me.HasInt32BeforeIndices3) Then Return False

            If (_other.HasShadowVolumeStreamAfterVertexStream <> Me.HasShadowVolumeStreamAfterVertexStream) Then Return False
            If (_other.HasMKNormalStream <> Me.HasMKNormalStream) Then Return False
            If (_other.HasMKNormalStreamBinormals <> Me.HasMKNormalStreamBinormals) Then Return False
            If (_other.AfterIndices3UnknownByteCount <> Me.AfterIndices3UnknownByteCount) Then Return False
            If (_other.HasUnk128Int32BulkArray <> Me.HasUnk128Int32BulkArray) Then Return False

            ' The method reaches this point only when all sixteen values match.
            Return True
        End Function
#End Region

#Region "PROPERTIES"
        ''' <summary>
        ''' Returns 1 to 4 from the file-version ladder, or the forced 3 for the Mortal Kombat and
        ''' Injustice ids.
        ''' </summary>
        Public ReadOnly Property Version As Integer Implements IFStaticMeshLODModelProfile.Version
            <DebuggerStepThrough()>
            Get
                Return Me._Version
            End Get
        End Property

        Public ReadOnly Property HasColorStream As Boolean Implements IFStaticMeshLODModelProfile.HasColorStream
            <DebuggerStepThrough()>
            Get
                Return Me._HasColorStream
            End Get
        End Property

        Public ReadOnly Property HasShadowVolumeStream As Boolean Implements IFStaticMeshLODModelProfile.HasShadowVolumeStream
            <DebuggerStepThrough()>
            Get
                Return Me._HasShadowVolumeStream
            End Get
        End Property

        Public ReadOnly Property HasEdges As Boolean Implements IFStaticMeshLODModelProfile.HasEdges
            <DebuggerStepThrough()>
            Get
                Return Me._HasEdges
            End Get
        End Property

        Public ReadOnly Property HasIndices2 As Boolean Implements IFStaticMeshLODModelProfile.HasIndices2
            <DebuggerStepThrough()>
            Get
                Return Me._HasIndices2
            End Get
        End Property

        Public ReadOnly Property HasIndices3 As Boolean Implements IFStaticMeshLODModelProfile.HasIndices3
            <DebuggerStepThrough()>
            Get
                Return Me._HasIndices3
            End Get
        End Property

        Public ReadOnly Property IgnoreFByteBulkDataElementCount As Boolean Implements IFStaticMeshLODModelProfile.IgnoreFByteBulkDataElementCount
            <DebuggerStepThrough()>
            Get
                Return Me._IgnoreFByteBulkDataElementCount
            End Get
        End Property

        Public ReadOnly Property HasFTRMeshUnkStream As Boolean Implements IFStaticMeshLODModelProfile.HasFTRMeshUnkStream
            <DebuggerStepThrough()>
            Get
                Return Me._HasFTRMeshUnkStream
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 unless a Transformers case set 1 or 2.
        ''' </summary>
        Public ReadOnly Property AfterIndicesInt32Count As Integer Implements IFStaticMeshLODModelProfile.AfterIndicesInt32Count
            <DebuggerStepThrough()>
            Get
                Return Me._AfterIndicesInt32Count
            End Get
        End Property

        Public ReadOnly Property HasInt32BeforeIndices As Boolean Implements IFStaticMeshLODModelProfile.HasInt32BeforeIndices
            <DebuggerStepThrough()>
            Get
                Return Me._HasInt32BeforeIndices
            End Get
        End Property

        Public ReadOnly Property HasInt32BeforeIndices3 As Boolean Implements IFStaticMeshLODModelProfile.HasInt32BeforeIndices3
            <DebuggerStepThrough()>
            Get
                Return Me._HasInt32BeforeIndices3
            End Get
        End Property

        Public ReadOnly Property HasShadowVolumeStreamAfterVertexStream As Boolean Implements IFStaticMeshLODModelProfile.HasShadowVolumeStreamAfterVertexStream
            <DebuggerStepThrough()>
            Get
                Return Me._HasShadowVolumeStreamAfterVertexStream
            End Get
        End Property

        Public ReadOnly Property HasMKNormalStream As Boolean Implements IFStaticMeshLODModelProfile.HasMKNormalStream
            <DebuggerStepThrough()>
            Get
                Return Me._HasMKNormalStream
            End Get
        End Property

        Public ReadOnly Property HasMKNormalStreamBinormals As Boolean Implements IFStaticMeshLODModelProfile.HasMKNormalStreamBinormals
            <DebuggerStepThrough()>
            Get
                Return Me._HasMKNormalStreamBinormals
            End Get
        End Property

        ''' <summary>
        ''' Returns 24 for the AHatInTime ids and 0 for every other profile.
        ''' </summary>
        Public ReadOnly Property AfterIndices3UnknownByteCount As Integer Implements IFStaticMeshLODModelProfile.AfterIndices3UnknownByteCount
            <DebuggerStepThrough()>
            Get
                Return Me._AfterIndices3UnknownByteCount
            End Get
        End Property

        ''' <summary>
        ''' Returns True only for the AlphaProtocol id.
        ''' </summary>
        Public ReadOnly Property HasUnk128Int32BulkArray As Boolean Implements IFStaticMeshLODModelProfile.HasUnk128Int32BulkArray
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnk128Int32BulkArray
            End Get
        End Property

#End Region
    End Class
End Namespace
