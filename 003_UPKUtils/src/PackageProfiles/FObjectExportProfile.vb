' Chooses, for one package profile, which optional fields and how many extra bytes an export entry
' is treated as having, and whether that profile is supported. The constructor first derives
' defaults from the package file version, then a Select Case on the game id overrides selected
' values, so a game branch always wins over the version rules. The results live in private fields
' behind read-only properties, so they are fixed once the constructor ends. ArePropertiesEqual
' compares all seventeen of these values against another export profile and stops at the first
' difference.
Imports UPK.Utils.Adapters

Namespace PackageProfiles
    Public Class FObjectExportProfile
        Inherits ProfileBase
        Implements IFObjectExportProfile

#Region "Properties"
        ''' <summary>
        ''' Backing fields for the read-only properties below. Each is assigned only in the
        ''' constructor, and any field the constructor does not touch keeps its default of False or
        ''' 0.
        ''' </summary>
        Private _HasArchetypeReference As Boolean

        Private _UnknownByteCount_AfterArchetypeReference As Integer

        Private _HasObjectFlags64 As Boolean

        Private _HasComponentMap As Boolean

        Private _HasExportFlags As Boolean

        Private _UnknownByteCount_AfterGuid As Integer

        Private _HasLegacySerialOffset As Boolean

        Private _UnknownByteCount_AfterSerialOffset As Integer

        Private _HasNetObjectCount As Boolean

        Private _HasGuid As Boolean

        Private _HasUnknownInt32IfExportFlag8_AfterSerialOffset As Boolean

        Private _HasExportFlags2 As Boolean

        Private _HasExportFlags2AsByte As Boolean

        Private _IsParentClassAfterObjectName As Boolean

        Private _HasMainPackageName As Boolean

        Private _HasSerialDataOffset64 As Boolean

        Private _HasGuidAfterFlags As Boolean

#End Region

        ''' <summary>
        ''' The order of steps matters: the version thresholds run first and the game branches run
        ''' second, so a branch can undo a version default. For example, the Injustice branch sets
        ''' UnknownByteCount_AfterGuid back to 0 whatever the version rule chose.
        ''' </summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FObjectExport")
            ' Starts unsupported. Every branch below sets it to True except those for
            ' Wheelman_V390_L32, GoWU_V835_L56, RocketLeague_V868_L22 and Undertow_V435_L0. Case
            ' Else also sets True, so any game id not listed is supported.
            IsSupported = False

            ' Worked example for a game that falls to Case Else with FileVersion 500: it is not
            ' below 249, so there is no legacy serial offset. Archetype reference, 64-bit object
            ' flags and export flags are on (500 is at least 220, 195 and 247). Net object count
            ' and guid are on (at least 322). There are 4 unknown bytes after the guid (at least
            ' 475). The component map is on (below 543).
            If profile.FileVersion < 249 Then
                _HasLegacySerialOffset = True
            End If

            If profile.FileVersion >= 220 Then
                _HasArchetypeReference = True
            End If

            If profile.FileVersion >= 195 Then
                _HasObjectFlags64 = True
            End If

            If profile.FileVersion >= 247 Then
                _HasExportFlags = True
            End If

            ' Net object count and guid share one threshold, so below version 322 both stay False.
            ' The exception is a game branch that sets HasGuid itself, as the Komplete Edition,
            ' Injustice and Mortal Kombat X branches do.
            If profile.FileVersion >= 322 Then
                _HasNetObjectCount = True
                _HasGuid = True
            End If

            If profile.FileVersion >= 475 Then
                _UnknownByteCount_AfterGuid = 4
            End If

            ' Like the legacy serial offset rule above, this threshold switches a field off as the
            ' version rises, while the other thresholds switch fields on.
            If profile.FileVersion < 543 Then
                _HasComponentMap = True
            End If

            ' Each game branch changes only the values it names, and the rest keep whatever the
            ' version rules produced. Wheelman_V390_L32 changes no value and stays unsupported, so
            ' its values come purely from the version.
            Select Case profile.GameId
                Case GameId.TomClancyR6Vegas2_V241_L71
                    IsSupported = True
                Case GameId.Bioshock3_V727_L75,
                    GameId.Bioshock3_V727_L78
                    _HasExportFlags2 = True
                    IsSupported = True
                Case GameId.AlphaProtocol_V539_L91
                    _HasComponentMap = False ' 529 is still unknown, Alpha Protocol is confirmed since it crashed.
                    IsSupported = True
                Case GameId.Wheelman_V390_L32
                    IsSupported = False ' 390 L32 is still unknown, Wheelman is confirmed since it crashed. 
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
                    GameId.Batman4ArkhamKnight_V863_L32995,
                    GameId.Batman3ArkhamOriginsOnline_V807_L104
                    ' The Batman ids keep all version-derived values and only add 4 unknown bytes
                    ' after the archetype reference.
                    _UnknownByteCount_AfterArchetypeReference = 4
                    IsSupported = True
                Case GameId.GoWU_V835_L56
                    IsSupported = False
                Case GameId.Huxley_V496_L22_23
                    _UnknownByteCount_AfterSerialOffset = 4
                    IsSupported = True
                Case GameId.RocketLeague_V868_L22
                    IsSupported = False
                Case GameId.Transformers_V511_L144,
                    GameId.Transformers_V511_L145,
                    GameId.Transformers_V537_L174
                    ' Both Transformers branches assign the same values: a one-byte second export
                    ' flags field and no component map. This overrides the version rule that
                    ' enables the component map below 543.
                    _HasExportFlags2 = True
                    _HasExportFlags2AsByte = True
                    _HasComponentMap = False
                    IsSupported = True
                Case GameId.Transformers_V846_L181_OverrideV566
                    _HasExportFlags2 = True
                    _HasExportFlags2AsByte = True
                    _HasComponentMap = False
                    IsSupported = True
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                    ' Net object count is turned off here while the guid is forced on, which
                    ' separates the two values that the version rule ties together.
                    _HasNetObjectCount = False
                    _HasGuid = True
                    IsSupported = True
                Case GameId.MK_Injustice_V573_L49
                    _UnknownByteCount_AfterArchetypeReference = 4
                    _HasComponentMap = True
                    _HasNetObjectCount = False
                    _HasGuid = True
                    _UnknownByteCount_AfterGuid = 0
                    IsSupported = True
                Case GameId.MK_MortalKombatX_V677_L157
                    ' Mortal Kombat X and Injustice2 share 20 unknown bytes after the archetype
                    ' reference and differ only in HasGuid. UnknownByteCount_AfterGuid is left to
                    ' the version rule here, unlike the Injustice branch, which zeroes it.
                    _UnknownByteCount_AfterArchetypeReference = 20
                    _HasComponentMap = True
                    _HasNetObjectCount = False
                    _HasGuid = True
                    IsSupported = True
                Case GameId.Injustice2_V732_L157
                    _UnknownByteCount_AfterArchetypeReference = 20
                    _HasComponentMap = True
                    _HasNetObjectCount = False
                    _HasGuid = False
                    IsSupported = True
                Case GameId.MortalKombat11_v769L157
                    ' This branch assigns nearly every value outright, so its result barely
                    ' depends on FileVersion. Only HasLegacySerialOffset (set when the version is
                    ' below 249) and HasExportFlags2AsByte (left False) are not assigned here.
                    _IsParentClassAfterObjectName = True
                    _HasArchetypeReference = False
                    _UnknownByteCount_AfterArchetypeReference = 0
                    _HasObjectFlags64 = True
                    _HasGuid = True
                    _HasGuidAfterFlags = True
                    _HasMainPackageName = True
                    _HasSerialDataOffset64 = True
                    _UnknownByteCount_AfterSerialOffset = 12
                    _HasComponentMap = False
                    _HasExportFlags = False
                    _HasExportFlags2 = False
                    _HasNetObjectCount = False
                    _UnknownByteCount_AfterGuid = 0
                    _HasUnknownInt32IfExportFlag8_AfterSerialOffset = False
                    IsSupported = True
                Case GameId.ArmyOf2_V445_L79,
                    GameId.ArmyOf2_V482_L22,
                    GameId.ArmyOf2_V483_L4317
                    ' The ArmyOf2 ids zero the unknown bytes after the guid, undoing the 4 that
                    ' the version rule gives from 475 upward.
                    _UnknownByteCount_AfterGuid = 0
                    IsSupported = True
                Case GameId.Undertow_V435_L0
                    ' This branch never assigns IsSupported, so it keeps the False set at the
                    ' start of the constructor.
                    _UnknownByteCount_AfterGuid = 4
                    ''' All files crashes when exporting due to too many.. unknowns.
                Case GameId.Thief4_V721_L148
                    ' Only this branch turns the conditional int32 after the serial offset on, and
                    ' the MortalKombat11 branch sets it False explicitly.
                    _HasUnknownInt32IfExportFlag8_AfterSerialOffset = True
                    IsSupported = True
                Case Else
                    ' A game id not matched above is supported with purely version-derived values.
                    IsSupported = True
            End Select
        End Sub

#Region "Properties"
        ''' <summary>
        ''' Each property only returns its backing field, so it reports what the constructor chose,
        ''' and the value cannot change afterwards.
        ''' </summary>
        Public ReadOnly Property HasArchetypeReference As Boolean Implements IFObjectExportProfile.HasArchetypeReference
            Get
                Return _HasArchetypeReference
            End Get
        End Property

        Public ReadOnly Property UnknownByteCount_AfterArchetypeReference As Integer Implements IFObjectExportProfile.UnknownByteCount_AfterArchetypeReference
            Get
                Return _UnknownByteCount_AfterArchetypeReference
            End Get
        End Property

        Public ReadOnly Property HasObjectFlags64 As Boolean Implements IFObjectExportProfile.HasObjectFlags64
            Get
                Return _HasObjectFlags64
            End Get
        End Property

        Public ReadOnly Property HasComponentMap As Boolean Implements IFObjectExportProfile.HasComponentMap
            Get
                Return _HasComponentMap
            End Get
        End Property

        Public ReadOnly Property HasExportFlags As Boolean Implements IFObjectExportProfile.HasExportFlags
            Get
                Return _HasExportFlags
            End Get
        End Property

        Public ReadOnly Property UnknownByteCount_AfterGuid As Integer Implements IFObjectExportProfile.UnknownByteCount_AfterGuid
            Get
                Return _UnknownByteCount_AfterGuid
            End Get
        End Property

        Public ReadOnly Property HasLegacySerialOffset As Boolean Implements IFObjectExportProfile.HasLegacySerialOffset
            Get
                Return _HasLegacySerialOffset
            End Get
        End Property

        Public ReadOnly Property UnknownByteCount_AfterSerialOffset As Integer Implements IFObjectExportProfile.UnknownByteCount_AfterSerialOffset
            Get
                Return _UnknownByteCount_AfterSerialOffset
            End Get
        End Property

        Public ReadOnly Property HasNetObjectCount As Boolean Implements IFObjectExportProfile.HasNetObjectCount
            Get
                Return _HasNetObjectCount
            End Get
        End Property

        Public ReadOnly Property HasGuid As Boolean Implements IFObjectExportProfile.HasGuid
            Get
                Return _HasGuid
            End Get
        End Property

        Public ReadOnly Property HasUnknownInt32IfExportFlag8_AfterSerialOffset As Boolean Implements IFObjectExportProfile.HasUnknownInt32IfExportFlag8_AfterSerialOffset
            Get
                Return _HasUnknownInt32IfExportFlag8_AfterSerialOffset
            End Get
        End Property

        Public ReadOnly Property HasExportFlags2 As Boolean Implements IFObjectExportProfile.HasExportFlags2
            Get
                Return _HasExportFlags2
            End Get
        End Property

        Public ReadOnly Property HasExportFlags2AsByte As Boolean Implements IFObjectExportProfile.HasExportFlags2AsByte
            Get
                Return _HasExportFlags2AsByte
            End Get
        End Property

        Public ReadOnly Property IsParentClassAfterObjectName As Boolean Implements IFObjectExportProfile.IsParentClassAfterObjectName
            Get
                Return _IsParentClassAfterObjectName
            End Get
        End Property

        Public ReadOnly Property HasMainPackageName As Boolean Implements IFObjectExportProfile.HasMainPackageName
            Get
                Return _HasMainPackageName
            End Get
        End Property

        Public ReadOnly Property HasSerialDataOffset64 As Boolean Implements IFObjectExportProfile.HasSerialDataOffset64
            Get
                Return _HasSerialDataOffset64
            End Get
        End Property

        Public ReadOnly Property HasGuidAfterFlags As Boolean Implements IFObjectExportProfile.HasGuidAfterFlags
            Get
                Return _HasGuidAfterFlags
            End Get
        End Property
#End Region

#Region "Methods"
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' The assignment converts other at run time, so an argument that does not implement
            ' IFObjectExportProfile throws InvalidCastException rather than returning False.
            Dim typedOther As IFObjectExportProfile = other
            ' The checks run value by value and return False at the first difference. Their order
            ' affects only which check ends the chain, not the outcome.
            If Me.HasArchetypeReference <> typedOther.HasArchetypeReference Then
                Return False
            ElseIf Me.UnknownByteCount_AfterArchetypeReference <> typedOther.UnknownByteCount_AfterArchetypeReference Then
                Return False
            ElseIf Me.HasObjectFlags64 <> typedOther.HasObjectFlags64 Then
                Return False
            ElseIf Me.HasComponentMap <> typedOther.HasComponentMap Then
                Return False
            ElseIf Me.HasExportFlags <> typedOther.HasExportFlags Then
                Return False
            ElseIf Me.UnknownByteCount_AfterGuid <> typedOther.UnknownByteCount_AfterGuid Then
                Return False
            ElseIf Me.HasLegacySerialOffset <> typedOther.HasLegacySerialOffset Then
                Return False
            ElseIf Me.UnknownByteCount_AfterSerialOffset <> typedOther.UnknownByteCount_AfterSerialOffset Then
                Return False
            ElseIf Me.HasNetObjectCount <> typedOther.HasNetObjectCount Then
                Return False
            ElseIf Me.HasGuid <> typedOther.HasGuid Then
                Return False
            ElseIf Me.HasUnknownInt32IfExportFlag8_AfterSerialOffset <> typedOther.HasUnknownInt32IfExportFlag8_AfterSerialOffset Then
                Return False
            ElseIf Me.HasExportFlags2 <> typedOther.HasExportFlags2 Then
                Return False
            ElseIf Me.HasExportFlags2AsByte <> typedOther.HasExportFlags2AsByte Then
                Return False
            ElseIf Me.IsParentClassAfterObjectName <> typedOther.IsParentClassAfterObjectName Then
                Return False
            ElseIf Me.HasMainPackageName <> typedOther.HasMainPackageName Then
                Return False
            ElseIf Me.HasSerialDataOffset64 <> typedOther.HasSerialDataOffset64 Then
                Return False
            ElseIf Me.HasGuidAfterFlags <> typedOther.HasGuidAfterFlags Then
                Return False
            Else
                ' Reached only when all seventeen values match. Assigning to the function name
                ' sets the return value, which would otherwise default to False.
                ArePropertiesEqual = True
            End If
        End Function
#End Region

    End Class
End Namespace
