
' Chooses per game how a name table entry is read: whether it has flags, whether those flags are
' 64-bit, whether the name ends with a zero, and whether its length is a single byte. Defaults are
' applied first, then the file-version rule, then a per-game Select that overrides them.
' DCUniverse and AVA stay unsupported; every other game is supported. ArePropertiesEqual compares
' all four values.
Namespace PackageProfiles
    Public Class FNameEntryProfile
        Inherits ProfileBase
        Implements IFNameEntryProfile

        Private _HasFlags As Boolean
        Private _Has64BitFlags As Boolean
        Private _IsNameEndedWithZero As Boolean
        Private _IsLenghtAsByte As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FNameEntry")
            ' Most games have flags and zero-terminated names.
            _HasFlags = True
            _IsNameEndedWithZero = True

            ' Decided before the game switch so that Wheelman and ME2 can turn it back off. For
            ' example, version 195 gives True and 194 gives False.
            If profile.FileVersion >= 195 Then
                _Has64BitFlags = True
            End If

            IsSupported = False

            Select Case profile.GameId
                Case GameId.DCUniverse_V648_6405
                    IsSupported = False

                ' R6Vegas2 differs in three ways at once: a byte length, no terminating zero and
                ' no flags.
                Case GameId.TomClancyR6Vegas2_V241_L71

                    _IsLenghtAsByte = True
                    _IsNameEndedWithZero = False
                    _HasFlags = False
                    IsSupported = True

                ' Only the terminating zero is dropped; flags and the version-derived 64-bit
                ' setting stay.
                Case GameId.Transformers_V846_L181_OverrideV566

                    _IsNameEndedWithZero = False
                    IsSupported = True

                Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                    IsSupported = False


                Case GameId.Wheelman_V390_L32

                    ' Turned off regardless of the file version, so the version rule above does
                    ' not apply to this game.
                    _Has64BitFlags = False
                    IsSupported = True
                Case GameId.MassEffect2_V512_L130

                    _Has64BitFlags = False
                    IsSupported = True
                Case GameId.MassEffect3_V684_L185,
                        GameId.MassEffect3_V684_L194,
                         GameId.MassEffect1_V684_L153,
                         GameId.MassEffectLE1_V684_L171,
                         GameId.MassEffectLE2_V684_L168,
                         GameId.MassEffectLE3_V685_L205

                    ' HasFlags is cleared, but Has64BitFlags keeps its version-derived value. Two
                    ' of these profiles whose file versions fall on either side of 195 therefore
                    ' compare unequal in ArePropertiesEqual, even though neither has flags.
                    _HasFlags = False
                    IsSupported = True
                Case GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157

                    _HasFlags = False
                    IsSupported = True

                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasFlags As Boolean Implements IFNameEntryProfile.HasFlags
            Get
                Return _HasFlags
            End Get
        End Property

        Public ReadOnly Property Has64BitFlags As Boolean Implements IFNameEntryProfile.Has64BitFlags
            Get
                Return _Has64BitFlags
            End Get
        End Property

        Public ReadOnly Property IsNameEndedWithZero As Boolean Implements IFNameEntryProfile.IsNameEndedWithZero
            Get
                Return _IsNameEndedWithZero
            End Get
        End Property

        Public ReadOnly Property IsLenghtAsByte As Boolean Implements IFNameEntryProfile.IsLenghtAsByte
            Get
                Return _IsLenghtAsByte
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' Requires other to implement IFNameEntryProfile, and returns False at the first of
            ' the four values that differs.
            Dim p2 As IFNameEntryProfile = other

            If HasFlags <> p2.HasFlags Then
                Return False
            End If

            If Has64BitFlags <> p2.Has64BitFlags Then
                Return False
            End If

            If IsNameEndedWithZero <> p2.IsNameEndedWithZero Then
                Return False
            End If

            If IsLenghtAsByte <> p2.IsLenghtAsByte Then
                Return False
            End If

            Return True
        End Function
    End Class
End Namespace
