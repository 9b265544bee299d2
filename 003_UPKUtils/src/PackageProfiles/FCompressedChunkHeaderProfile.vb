' Chooses per game the layout of a compressed chunk header: whether the uncompressed data is
' treated as equal-size, whether a padding Int32 is present, and whether the block size is 64-bit.
' Values are set once in the constructor from the game id and are only read afterwards. Unlisted
' games are supported with all three False. ArePropertiesEqual compares the three flags.
Namespace PackageProfiles
    Public Class FCompressedChunkHeaderProfile
        Inherits ProfileBase
        Implements IFCompressedChunkHeaderProfile

        Private _IsEqualSizeUncompressedData As Boolean
        Private _HasPadInt32 As Boolean
        Private _HasBlockSize64 As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FCompressedChunkHeader")
            IsSupported = False

            Select Case profile.GameId
                ' Alice Madness Returns and the Batman3 builds below differ from the default only
                ' in IsEqualSizeUncompressedData.
                Case GameId.AliceMadnessReturs_V690_L0
                    _IsEqualSizeUncompressedData = True
                    IsSupported = True
                Case GameId.Batman3_V806_L103,
                        GameId.Batman3ArkhamOriginsPS3_V806_L137,
                        GameId.Batman3_V806_L138,
                        GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103,
                        GameId.Batman3_V807_L137,
                        GameId.Batman3ArkhamOriginsOnline_V807_L104

                    _IsEqualSizeUncompressedData = True
                    IsSupported = True

                Case GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157

                    ' The pad Int32 and the 64-bit block size come together for these three games,
                    ' the same ones that use 64-bit sizes in FCompressedChunkBlockProfile.
                    _HasPadInt32 = True
                    _HasBlockSize64 = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property IsEqualSizeUncompressedData As Boolean Implements IFCompressedChunkHeaderProfile.IsEqualSizeUncompressedData
            Get
                Return _IsEqualSizeUncompressedData
            End Get
        End Property

        Public ReadOnly Property HasPadInt32 As Boolean Implements IFCompressedChunkHeaderProfile.HasPadInt32
            Get
                Return _HasPadInt32
            End Get
        End Property

        Public ReadOnly Property HasBlockSize64 As Boolean Implements IFCompressedChunkHeaderProfile.HasBlockSize64
            Get
                Return _HasBlockSize64
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' other must implement IFCompressedChunkHeaderProfile for the implicit conversion to
            ' succeed; otherwise it throws InvalidCastException.
            Dim p2 As IFCompressedChunkHeaderProfile = other

            If IsEqualSizeUncompressedData <> p2.IsEqualSizeUncompressedData Then
                Return False
            End If

            If HasPadInt32 <> p2.HasPadInt32 Then
                Return False
            End If

            If HasBlockSize64 <> p2.HasBlockSize64 Then
                Return False
            End If

            Return True
        End Function
    End Class
End Namespace
