' Chooses the property tag layout values for one package profile. These are flags for
' byte-property enums, byte-stored bools, an Int16 type and a property code, two extra byte
' counts, and the list of property types treated as nameless. The constructor sets two flags from
' FileVersion, then a Select Case on the game id overrides them and adds game-specific values.
' ArePropertiesEqual compares everything with another tag profile and treats the nameless lists as
' sets.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties.Tags

Namespace PackageProfiles
    Public Class FPropertyTagProfile
        Inherits ProfileBase
        Implements IFPropertyTagProfile

        ''' <summary>
        ''' A shared seven-type list reused by several Batman branches. Those branches assign this
        ''' same instance rather than a copy, and the Arkham Knight branch builds a new array from
        ''' it instead of changing it.
        ''' </summary>
        Private Shared _batmanNamelessProperties As IEnumerable(Of PropertyType) = {
                PropertyType.IntProperty,
                PropertyType.FloatProperty,
                PropertyType.NameProperty,
                PropertyType.VectorProperty,
                PropertyType.RotatorProperty,
                PropertyType.StrProperty,
                PropertyType.ObjectProperty
            }

#Region "Properties"
        Private _IsBytePropertyUsedForEnum As Boolean

        Private _IsBoolPropertyStoredAsByte As Boolean

        Private _HasTypeInt16 As Boolean

        Private _HasPropertyCode As Boolean

        ''' <summary>
        ''' Starts as an empty array, so NamelessPropertyTypes never returns Nothing for games that
        ''' assign no list, and the Except calls in ArePropertiesEqual have something to enumerate.
        ''' </summary>
        Private _NamelessPropertyTypes As IEnumerable(Of PropertyType) = {}

        Private _IsBytePropertyNamedEnumProperty As Boolean

        Private _ByteCountBeforeTypeCode As Integer

        Private _ByteCountAfterArrayIndex As Integer

#End Region

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FPropertyTag")
            ' These version rules run before the game switch: 633 and above enables byte
            ' properties for enums, and 673 and above stores bools as bytes. For example,
            ' FileVersion 650 gets the first flag but not the second, unless a branch overrides
            ' them.
            If profile.FileVersion >= 633 Then
                _IsBytePropertyUsedForEnum = True
            End If

            If profile.FileVersion >= 673 Then
                _IsBoolPropertyStoredAsByte = True
            End If

            ' Set after the version rules but before the switch. Every branch assigns it except
            ' DCUniverse_V648_6405, which therefore stays unsupported.
            IsSupported = False

            Select Case profile.GameId
                Case GameId.Transformers_V846_L181_OverrideV566
                    _IsBytePropertyUsedForEnum = False
                    _IsBoolPropertyStoredAsByte = False
                    IsSupported = True
                Case GameId.GoWU_V835_L56
                    _IsBytePropertyUsedForEnum = False
                    IsSupported = True
                ' The Borderlands ids force enum use whatever their FileVersion, since the version
                ' rule alone only enables it from 633.
                Case GameId.Borderlands_V595_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
                    _IsBytePropertyUsedForEnum = True
                    IsSupported = True
                ' These three ids switch off both version-derived flags and set the rest
                ' themselves, so their result is the same for any FileVersion.
                Case GameId.MK_MortalKombatX_V677_L157,
                    GameId.Injustice2_V732_L157,
                    GameId.MortalKombat11_v769L157
                    _IsBytePropertyNamedEnumProperty = True
                    _IsBytePropertyUsedForEnum = False
                    _IsBoolPropertyStoredAsByte = False
                    IsSupported = True
                Case GameId.Batman2ArkhamCity_V805_L101,
                    GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124,
                    GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125,
                    GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127,
                    GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135,
                    GameId.Batman3Gangland_V806_L102
                    _HasTypeInt16 = True
                    _HasPropertyCode = True
                    _NamelessPropertyTypes = _batmanNamelessProperties
                    _IsBytePropertyUsedForEnum = False
                    IsSupported = True
                ' Unlike the other ArkhamCity id, this one has 4 bytes before the type code and 2
                ' after the array index, but an empty nameless list.
                Case GameId.Batman2ArkhamCity_V805_L102
                    _ByteCountBeforeTypeCode = 4
                    _HasTypeInt16 = True
                    _HasPropertyCode = True
                    _IsBytePropertyUsedForEnum = False
                    _ByteCountAfterArrayIndex = 2
                    IsSupported = True
                Case GameId.Batman3_V806_L103
                    _HasTypeInt16 = True
                    _HasPropertyCode = True
                    _NamelessPropertyTypes = _batmanNamelessProperties
                    ' Support for these three ids comes from the shared
                    ' PackageProfile.SupportedUntestedProfiles value at construction time, not
                    ' from a fixed True.
                    IsSupported = PackageProfile.SupportedUntestedProfiles
                Case GameId.Batman3_V806_L138
                    ' Only the Int16 type is set, so the enum and bool flags keep their
                    ' version-derived values here and for Batman3_V807_L137.
                    _HasTypeInt16 = True
                    IsSupported = PackageProfile.SupportedUntestedProfiles
                Case GameId.Batman3_V807_L137
                    _HasTypeInt16 = True
                    IsSupported = PackageProfile.SupportedUntestedProfiles
                Case GameId.Batman3ArkhamOriginsPS3_V806_L137,
                    GameId.Batman3ArkhamOrigins_V807_L138
                    _HasTypeInt16 = True
                    ' this is here because it was wrongly copied from the PC version which
                    ' didn't set _IsBytePropertyUsedForEnum anywhere after defaulting it to true
                    _IsBytePropertyUsedForEnum = False
                    IsSupported = True
                Case GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103,
                    GameId.Batman3ArkhamOriginsOnline_V807_L104
                    ' Note it has a fixed int32 array count after the array index.
                    _HasTypeInt16 = True
                    _HasPropertyCode = True
                    _NamelessPropertyTypes = _batmanNamelessProperties
                    ' this is here because it was wrongly copied from the PC version which
                    ' didn't set _IsBytePropertyUsedForEnum anywhere after defaulting it to true
                    _IsBytePropertyUsedForEnum = False
                    IsSupported = True
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    _HasTypeInt16 = True
                    _HasPropertyCode = True
                    ' this is here because it was wrongly copied from the PC version which
                    ' didn't set _IsBytePropertyUsedForEnum anywhere after defaulting it to true
                    _IsBytePropertyUsedForEnum = False
                    _IsBoolPropertyStoredAsByte = False
                    ' Append yields a new sequence and ToArray materializes it. This gives eight
                    ' types here and leaves the shared seven-type list unchanged for the other
                    ' Batman branches.
                    _NamelessPropertyTypes = _batmanNamelessProperties.Append(PropertyType.BoolProperty).ToArray()
                    IsSupported = True
                ' An empty branch: IsSupported stays False and the flags keep their
                ' version-derived values.
                Case GameId.DCUniverse_V648_6405
                Case Else
                    ' Unlisted games are supported with only the version-derived flags.
                    IsSupported = True
            End Select
        End Sub

#Region "Properties"
        Public ReadOnly Property IsBytePropertyUsedForEnum As Boolean Implements IFPropertyTagProfile.IsBytePropertyUsedForEnum
            Get
                Return _IsBytePropertyUsedForEnum
            End Get
        End Property

        Public ReadOnly Property IsBoolPropertyStoredAsByte As Boolean Implements IFPropertyTagProfile.IsBoolPropertyStoredAsByte
            Get
                Return _IsBoolPropertyStoredAsByte
            End Get
        End Property

        Public ReadOnly Property HasTypeInt16 As Boolean Implements IFPropertyTagProfile.HasTypeInt16
            Get
                Return _HasTypeInt16
            End Get
        End Property

        Public ReadOnly Property HasPropertyCode As Boolean Implements IFPropertyTagProfile.HasPropertyCode
            Get
                Return _HasPropertyCode
            End Get
        End Property

        Public ReadOnly Property NamelessPropertyTypes As IEnumerable(Of PropertyType) Implements IFPropertyTagProfile.NamelessPropertyTypes
            Get
                Return _NamelessPropertyTypes
            End Get
        End Property

        Public ReadOnly Property IsBytePropertyNamedEnumProperty As Boolean Implements IFPropertyTagProfile.IsBytePropertyNamedEnumProperty
            Get
                Return _IsBytePropertyNamedEnumProperty
            End Get
        End Property

        Public ReadOnly Property ByteCountBeforeTypeCode As Integer Implements IFPropertyTagProfile.ByteCountBeforeTypeCode
            Get
                Return _ByteCountBeforeTypeCode
            End Get
        End Property

        Public ReadOnly Property ByteCountAfterArrayIndex As Integer Implements IFPropertyTagProfile.ByteCountAfterArrayIndex
            Get
                Return _ByteCountAfterArrayIndex
            End Get
        End Property
#End Region


#Region "Methods"
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' The conversion of other happens at run time, so a profile that does not implement
            ' IFPropertyTagProfile throws InvalidCastException.
            Dim typedOther As IFPropertyTagProfile = other
            If Me.IsBytePropertyUsedForEnum <> typedOther.IsBytePropertyUsedForEnum Then
                Return False
            ElseIf Me.IsBoolPropertyStoredAsByte <> typedOther.IsBoolPropertyStoredAsByte Then
                Return False
            ElseIf Me.HasTypeInt16 <> typedOther.HasTypeInt16 Then
                Return False
            ElseIf Me.HasPropertyCode <> typedOther.HasPropertyCode Then
                Return False
            ElseIf Me.NamelessPropertyTypes.Except(typedOther.NamelessPropertyTypes).Count <> 0 OrElse
                    typedOther.NamelessPropertyTypes.Except(Me.NamelessPropertyTypes).Count <> 0 Then
                Return False
            ElseIf Me.IsBytePropertyNamedEnumProperty <> typedOther.IsBytePropertyNamedEnumProperty Then
                Return False
            ElseIf Me.ByteCountBeforeTypeCode <> typedOther.ByteCountBeforeTypeCode Then
                Return False
            ElseIf Me.ByteCountAfterArrayIndex <> typedOther.ByteCountAfterArrayIndex Then
                Return False
            Else
                ' Reached only when every check passes, and the assignment to the function name
                ' makes the result True.
                ArePropertiesEqual = True
            End If
        End Function
#End Region
    End Class
End Namespace
