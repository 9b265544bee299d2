' Decides, from a PackageProfileId, which optional values apply to "FStaticMeshSection" data and
' whether the profile is supported. The constructor first enables four flags by ascending
' file-version thresholds, then lets individual GameId cases clear, force or add flags. Unlike the
' other mesh profiles' constructors, it has no trailing file-version check, so the outcome of the
' Select is final. All state is fixed after construction, and ArePropertiesEqual compares it field
' by field.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace PackageProfiles.Meshes

    ''' <summary>
    ''' Fields are written only in New and exposed through read-only properties, so instances stay
    ''' unchanged once built.
    ''' </summary>
    Public Class FStaticMeshSectionProfile
        Inherits ProfileBase
        Implements IFStaticMeshSectionProfile

        ''' <summary>
        ''' These four flags come from file-version thresholds; every other flag is set only by a
        ''' GameId case.
        ''' </summary>
        Private _HasEnableShadowCasting As Boolean
        Private _HasIndex As Boolean
        Private _HasArrayOfInt32Pair As Boolean
        Private _HasConditionalPS3StaticMeshData As Boolean
        Private _HasUnknownObjectRefAfterArrayOfInt32Pair As Boolean
        Private _HasUnknownFGuidArrayAfterF28 As Boolean
        Private _HasUnknownStringAfterPS3Data As Boolean
        Private _HasUnk30 As Boolean
        Private _HasUnk34 As Boolean
        Private _HasUnk38 As Boolean
        Private _HasUnknownStringBeforePS3Data As Boolean

#Region "CONSTRUCTOR / DESTRUCTOR"
        ''' <summary>
        ''' The thresholds must run before the Select because several cases clear flags that the
        ''' thresholds may have turned on.
        ''' </summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshSection")

            ' Main
            If (profile.FileVersion >= 473) Then
                Me._HasEnableShadowCasting = True
            End If

            If (profile.FileVersion >= 492) Then
                Me._HasIndex = True
            End If

            If (profile.FileVersion >= 514) Then
                Me._HasArrayOfInt32Pair = True
            End If

            If (profile.FileVersion >= 618) Then
                Me._HasConditionalPS3StaticMeshData = True
            End If

            ' Starts as False, so that each case and Case Else decides support explicitly.
            Me.IsSupported = False

            Select Case profile.GameId
                Case GameId.AHatInTime_V893_L5
                    ' This applies only to AHatInTime_V893; the V888 id falls through to Case Else
                    ' with the flag left False.
                    Me._HasUnknownObjectRefAfterArrayOfInt32Pair = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Turok_V393_L46,
                     GameId.Turok_V393_L58
                    Me.IsSupported = False
                    Exit Select

                ' Every threshold-based flag is cleared, so this id reads none of them whatever
                ' its file version.
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                    Me._HasEnableShadowCasting = False
                    Me._HasIndex = False
                    Me._HasArrayOfInt32Pair = False
                    Me._HasUnknownObjectRefAfterArrayOfInt32Pair = False
                    Me._HasConditionalPS3StaticMeshData = False
                    Me.IsSupported = True
                    Exit Select

                ' These ids clear the same flags as the case above and also enable the FGuid
                ' array, which is set only here.
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46,
                     GameId.MK_Injustice_V573_L49,
                     GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                     GameId.MortalKombat11_v769L157
                    Me._HasEnableShadowCasting = False
                    Me._HasUnknownFGuidArrayAfterF28 = True
                    Me._HasIndex = False
                    Me._HasArrayOfInt32Pair = False
                    Me._HasUnknownObjectRefAfterArrayOfInt32Pair = False
                    Me._HasConditionalPS3StaticMeshData = False
                    Me.IsSupported = True
                    Exit Select

                Case GameId.MassEffect_V491_L1008,
                     GameId.MassEffect3_V684_L185,
                     GameId.MassEffect3_V684_L194,
                     GameId.MassEffect1_V684_L153,
                     GameId.MassEffectLE1_V684_L171,
                     GameId.MassEffectLE2_V684_L168,
                     GameId.MassEffectLE3_V685_L205
                    Me.IsSupported = False
                    Exit Select

                ' Only this Mass Effect id is supported; the other Mass Effect ids in the case
                ' above are marked unsupported.
                Case GameId.MassEffect2_V512_L130
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Huxley_V491_L13_16,
                     GameId.Huxley_V496_L16,
                     GameId.Huxley_V496_L17_21,
                     GameId.Huxley_V496_L22_23
                    Me.IsSupported = False
                    Exit Select

                Case GameId.Transformers_V511_L144,
                     GameId.Transformers_V511_L145,
                     GameId.Transformers_V537_L174,
                     GameId.Transformers_V846_L181_OverrideV566
                    ' The Int32 pair array is forced on even when the file version is below 514,
                    ' and the conditional PS3 data is forced off even at 618 or above.
                    Me._HasArrayOfInt32Pair = True
                    Me._HasConditionalPS3StaticMeshData = False
                    Me.IsSupported = True
                    Exit Select

                Case GameId.FableAnniversary_V860_L26985
                    Me.IsSupported = False
                    Exit Select

                Case GameId.GoWU_V835_L56
                    Me.IsSupported = False
                    Exit Select

                Case GameId.MOH2010_V581_L58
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
                    ' The Batman ids share this single flag with the AHatInTime V893 case.
                    Me._HasUnknownObjectRefAfterArrayOfInt32Pair = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.AlphaProtocol_V539_L91
                    ' The three Unk flags are set together, and only for AlphaProtocol.
                    Me._HasUnk30 = True
                    Me._HasUnk34 = True
                    Me._HasUnk38 = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.Bioshock3_V727_L75,
                     GameId.Bioshock3_V727_L78
                    ' The string before the PS3 data is enabled only for the Bioshock3 ids, and
                    ' the string after it only for the XcomB id below; no case sets both.
                    Me._HasUnknownStringBeforePS3Data = True
                    Me.IsSupported = True
                    Exit Select

                Case GameId.XCom2_V845_L101_108
                    Me.IsSupported = False
                    Exit Select

                Case GameId.XcomB_Declassified_V849_L32795
                    Me._HasUnknownStringAfterPS3Data = True
                    Me.IsSupported = True
                    Exit Select

                ' Any unlisted game is supported and keeps exactly the flags that its file version
                ' produced.
                Case Else
                    Me.IsSupported = True
                    Exit Select
            End Select
        End Sub
#End Region

#Region "METHODS"
        ''' <summary>
        ''' DirectCast throws if other does not implement IFStaticMeshSectionProfile. All eleven
        ''' flags are compared and the method returns False at the first mismatch, so any flag added
        ''' to the class needs a line here too.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim _other As IFStaticMeshSectionProfile = DirectCast(other, IFStaticMeshSectionProfile)

            If (_other.HasEnableShadowCasting <> Me.HasEnableShadowCasting) Then Return False
            If (_other.HasIndex <> Me.HasIndex) Then Return False
            If (_other.HasArrayOfInt32Pair <> Me.HasArrayOfInt32Pair) Then Return False
            If (_other.HasConditionalPS3StaticMeshData <> Me.HasConditionalPS3StaticMeshData) Then Return False
            If (_other.HasUnknownObjectRefAfterArrayOfInt32Pair <> Me.HasUnknownObjectRefAfterArrayOfInt32Pair) Then Return False
            If (_other.HasUnknownFGuidArrayAfterF28 <> Me.HasUnknownFGuidArrayAfterF28) Then Return False
            If (_other.HasUnknownStringAfterPS3Data <> Me.HasUnknownStringAfterPS3Data) Then Return False

            ' The three Unk flags are compared separately, although the only case that sets them
            ' sets all three together.
            If (_other.HasUnk30 <> Me.HasUnk30) Then Return False
            If (_other.HasUnk34 <> Me.HasUnk34) Then Return False
            If (_other.HasUnk38 <> Me.HasUnk38) Then Return False

            If (_other.HasUnknownStringBeforePS3Data <> Me.HasUnknownStringBeforePS3Data) Then Return False

            Return True
        End Function
#End Region

#Region "PROPERTIES"
        ''' <summary>
        ''' True for file version 473 and up, except for the Mortal Kombat and Injustice ids, which
        ''' clear it.
        ''' </summary>
        Public ReadOnly Property HasEnableShadowCasting As Boolean Implements IFStaticMeshSectionProfile.HasEnableShadowCasting
            <DebuggerStepThrough()>
            Get
                Return Me._HasEnableShadowCasting
            End Get
        End Property

        Public ReadOnly Property HasIndex As Boolean Implements IFStaticMeshSectionProfile.HasIndex
            <DebuggerStepThrough()>
            Get
                Return Me._HasIndex
            End Get
        End Property

        ''' <summary>
        ''' True for file version 514 and up, and for the Transformers ids; the Mortal Kombat and
        ''' Injustice ids clear it.
        ''' </summary>
        Public ReadOnly Property HasArrayOfInt32Pair As Boolean Implements IFStaticMeshSectionProfile.HasArrayOfInt32Pair
            <DebuggerStepThrough()>
            Get
                Return Me._HasArrayOfInt32Pair
            End Get
        End Property


        ''' <summary>
        ''' True for file version 618 and up, except for the Mortal Kombat, Injustice and
        ''' Transformers ids, which clear it.
        ''' </summary>
        Public ReadOnly Property HasConditionalPS3StaticMeshData As Boolean Implements IFStaticMeshSectionProfile.HasConditionalPS3StaticMeshData
            <DebuggerStepThrough()>
            Get
                Return Me._HasConditionalPS3StaticMeshData
            End Get
        End Property

        Public ReadOnly Property HasUnknownObjectRefAfterArrayOfInt32Pair As Boolean Implements IFStaticMeshSectionProfile.HasUnknownObjectRefAfterArrayOfInt32Pair
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnknownObjectRefAfterArrayOfInt32Pair
            End Get
        End Property

        Public ReadOnly Property HasUnknownFGuidArrayAfterF28 As Boolean Implements IFStaticMeshSectionProfile.HasUnknownFGuidArrayAfterF28
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnknownFGuidArrayAfterF28
            End Get
        End Property

        Public ReadOnly Property HasUnknownStringAfterPS3Data As Boolean Implements IFStaticMeshSectionProfile.HasUnknownStringAfterPS3Data
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnknownStringAfterPS3Data
            End Get
        End Property

        Public ReadOnly Property HasUnk30 As Boolean Implements IFStaticMeshSectionProfile.HasUnk30
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnk30
            End Get
        End Property

        Public ReadOnly Property HasUnk34 As Boolean Implements IFStaticMeshSectionProfile.HasUnk34
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnk34
            End Get
        End Property

        Public ReadOnly Property HasUnk38 As Boolean Implements IFStaticMeshSectionProfile.HasUnk38
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnk38
            End Get
        End Property

        Public ReadOnly Property HasUnknownStringBeforePS3Data As Boolean Implements IFStaticMeshSectionProfile.HasUnknownStringBeforePS3Data
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnknownStringBeforePS3Data
            End Get
        End Property
#End Region
    End Class
End Namespace
