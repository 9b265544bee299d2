' Chooses per game the layout of a compressed chunk definition: 64-bit offsets, a 64-bit size, an
' extra Int32 after the compressed size, and groups. The constructor sets these once from the game
' id, and unlisted games are supported with all four False. ArePropertiesEqual compares all four
' against another profile of this kind.
Namespace PackageProfiles
    Public Class FCompressedChunkDefinitionProfile
        Inherits ProfileBase
        Implements IFCompressedChunkDefinitionProfile

        Private _HasOffsets64 As Boolean
        Private _HasUnknownInt32AfterCompressedSize As Boolean
        Private _HasSize64 As Boolean
        Private _HasGroups As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "CompressedChunkDefinition")
            IsSupported = False

            Select Case profile.GameId
                Case GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157

                    _HasOffsets64 = True
                    IsSupported = True
                Case GameId.MortalKombat11_v769L157

                    ' MK11 is the only game with a 64-bit size and groups, on top of the 64-bit
                    ' offsets it shares with MKX and Injustice2.
                    _HasOffsets64 = True
                    _HasSize64 = True
                    _HasGroups = True
                    IsSupported = True
                ' Only the L22 Rocket League build is listed; L20_21 and L32 fall to Case Else and
                ' keep 32-bit offsets.
                Case GameId.RocketLeague_V868_L22

                    _HasOffsets64 = True
                    IsSupported = True
                Case GameId.Bulletstorm_V742_L29

                    ' Bulletstorm is the only game with the extra Int32 after the compressed size.
                    _HasUnknownInt32AfterCompressedSize = True
                    IsSupported = True
                Case GameId.Outlast2_V882_L66,
                        GameId.Outlast2_V882_L200

                    _HasOffsets64 = True
                    IsSupported = True

                Case Else

                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasOffsets64 As Boolean Implements IFCompressedChunkDefinitionProfile.HasOffsets64
            Get
                Return _HasOffsets64
            End Get
        End Property

        Public ReadOnly Property HasUnknownInt32AfterCompressedSize As Boolean Implements IFCompressedChunkDefinitionProfile.HasUnknownInt32AfterCompressedSize
            Get
                Return _HasUnknownInt32AfterCompressedSize
            End Get
        End Property

        Public ReadOnly Property HasSize64 As Boolean Implements IFCompressedChunkDefinitionProfile.HasSize64
            Get
                Return _HasSize64
            End Get
        End Property

        Public ReadOnly Property HasGroups As Boolean Implements IFCompressedChunkDefinitionProfile.HasGroups
            Get
                Return _HasGroups
            End Get
        End Property


        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' Requires other to implement IFCompressedChunkDefinitionProfile, because the implicit
            ' conversion throws InvalidCastException otherwise. The first differing flag returns
            ' False.
            Dim p2 As IFCompressedChunkDefinitionProfile = other

            If HasOffsets64 <> p2.HasOffsets64 Then
                Return False
            End If

            If HasUnknownInt32AfterCompressedSize <> p2.HasUnknownInt32AfterCompressedSize Then
                Return False
            End If

            If HasSize64 <> p2.HasSize64 Then
                Return False
            End If

            If HasGroups <> p2.HasGroups Then
                Return False
            End If

            Return True
        End Function
    End Class

End Namespace
