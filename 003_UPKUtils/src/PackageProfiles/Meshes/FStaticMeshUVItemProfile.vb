' Works out, from a PackageProfileId, which per-vertex values apply to "FStaticMeshUVItem" data
' and whether the profile is supported. File-version thresholds set the position, color, binormal
' and second-color flags first. A few GameId cases then override them or add normal-handling
' flags. ArePropertiesEqual compares the seven resulting flags.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace PackageProfiles.Meshes

    Public Class FStaticMeshUVItemProfile
        Inherits ProfileBase
        Implements IFStaticMeshUVItemProfile

        Private _HasPos As Boolean
        Private _HasColor As Boolean
        Private _HasBinormals As Boolean
        Private _HasColor2 As Boolean
        Private _ForceDisableStaticNormals As Boolean
        Private _ForceEnableStaticNormals As Boolean
        Private _HasUnknownIntBeforeNormals As Boolean

#Region "CONSTRUCTOR / DESTRUCTOR"
        ''' <summary>
        ''' Game cases may override the threshold flags only because the thresholds run first.
        ''' </summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshUVItem")

            ' Position and color are tied to the same threshold, so for any file version both are
            ' set or neither is.
            If profile.FileVersion < 472 Then
                Me._HasPos = True
                Me._HasColor = True
            End If

            ' For example, file version 474 drops position and color (474 is not below 472) but
            ' keeps binormals (474 is below 477).
            If profile.FileVersion < 477 Then
                Me._HasBinormals = True
            End If

            ' The range is half-open: 434 through 614 inclusive. Version 500 sets the flag; 615
            ' does not.
            If (profile.FileVersion >= 434 AndAlso profile.FileVersion < 615) Then
                Me._HasColor2 = True
            End If

            Me.IsSupported = False

            Select Case profile.GameId
                ' This is the only id that force-enables static normals and the Int32 before
                ' normals, and it also clears position and color whatever its file version.
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                    Me._ForceEnableStaticNormals = True
                    Me._HasPos = False
                    Me._HasColor = False
                    Me._HasUnknownIntBeforeNormals = True
                    Me.IsSupported = True
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46,
                     GameId.MK_Injustice_V573_L49,
                     GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                     GameId.MortalKombat11_v769L157
                    ' Only these ids force static normals off; the two Force flags are never both
                    ' True for one profile.
                    Me._ForceDisableStaticNormals = True
                    Me.IsSupported = True

                Case GameId.A51_V377_L25
                    Me.IsSupported = False
                Case GameId.AVA_V451_L52,
                     GameId.AVA_V451_L53
                    Me.IsSupported = False
                Case GameId.Fury_V407_L26,
                     GameId.Fury_V407_L36
                    Me.IsSupported = False
                Case GameId.APB_V547_L31,
                     GameId.APB_V547_L32
                    Me.IsSupported = False
                Case GameId.MOH2010_V581_L58
                    Me.IsSupported = False
                Case GameId.Undertow_V435_L0
                    Me.IsSupported = False

                ' Color2 is cleared here regardless of the 434-to-614 range.
                Case GameId.Transformers_V846_L181_OverrideV566
                    Me._HasColor2 = False
                    Me.IsSupported = True

                ' An unlisted game is supported and keeps only the threshold flags.
                Case Else
                    Me.IsSupported = True
            End Select
        End Sub
#End Region

#Region "METHODS"
        ''' <summary>
        ''' DirectCast throws if other does not implement IFStaticMeshUVItemProfile; the method
        ''' returns False at the first of the seven flags that differs.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim _other As IFStaticMeshUVItemProfile = DirectCast(other, IFStaticMeshUVItemProfile)

            If (_other.HasPos <> Me.HasPos) Then Return False
            If (_other.HasColor <> Me.HasColor) Then Return False
            If (_other.HasBinormals <> Me.HasBinormals) Then Return False
            If (_other.HasColor2 <> Me.HasColor2) Then Return False
            If (_other.ForceDisableStaticNormals <> Me.ForceDisableStaticNormals) Then Return False
            If (_other.ForceEnableStaticNormals <> Me.ForceEnableStaticNormals) Then Return False

            If (_other.HasUnknownIntBeforeNormals <> Me.HasUnknownIntBeforeNormals) Then Return False

            Return True
        End Function
#End Region

#Region "PROPERTIES"
        Public ReadOnly Property HasPos As Boolean Implements IFStaticMeshUVItemProfile.HasPos
            <DebuggerStepThrough()>
            Get
                Return Me._HasPos
            End Get
        End Property

        Public ReadOnly Property HasColor As Boolean Implements IFStaticMeshUVItemProfile.HasColor
            <DebuggerStepThrough()>
            Get
                Return Me._HasColor
            End Get
        End Property

        Public ReadOnly Property HasBinormals As Boolean Implements IFStaticMeshUVItemProfile.HasBinormals
            <DebuggerStepThrough()>
            Get
                Return Me._HasBinormals
            End Get
        End Property

        Public ReadOnly Property HasColor2 As Boolean Implements IFStaticMeshUVItemProfile.HasColor2
            <DebuggerStepThrough()>
            Get
                Return Me._HasColor2
            End Get
        End Property

        Public ReadOnly Property ForceDisableStaticNormals As Boolean Implements IFStaticMeshUVItemProfile.ForceDisableStaticNormals
            <DebuggerStepThrough()>
            Get
                Return Me._ForceDisableStaticNormals
            End Get
        End Property


        ''' <summary>
        ''' True only for the MK_MortalKombatVsDCUniverse_V402 id.
        ''' </summary>
        Public ReadOnly Property ForceEnableStaticNormals As Boolean Implements IFStaticMeshUVItemProfile.ForceEnableStaticNormals
            <DebuggerStepThrough()>
            Get
                Return Me._ForceEnableStaticNormals
            End Get
        End Property

        Public ReadOnly Property HasUnknownIntBeforeNormals As Boolean Implements IFStaticMeshUVItemProfile.HasUnknownIntBeforeNormals
            <DebuggerStepThrough()>
            Get
                Return Me._HasUnknownIntBeforeNormals
            End Get
        End Property
#End Region
    End Class
End Namespace
