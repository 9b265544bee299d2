' Works out, once per package profile, how the FByteBulkData structure is laid out for a game and
' platform: which optional fields exist, whether disk offset and size are 64-bit, and which flag
' values mark Oodle or LZ4 compressed data. The constructor applies the file-version rule first,
' then a per-game Select that adds or overrides values. The properties only return what the
' constructor set. ArePropertiesEqual compares these eight values against another profile of the
' same kind.
Imports UPK.Utils.GameProfiles

Namespace PackageProfiles
    Public Class FByteBulkDataProfile
        Inherits ProfileBase
        Implements IFByteBulkDataProfile

        ''' <summary>
        ''' Every layout switch defaults to False and is written only by the constructor.
        ''' </summary>
        Private _IgnoreSeparateDataFlag As Boolean
        Private _HasDiskDataOffset64 As Boolean
        Private _HasDiskDataSize64 As Boolean
        Private _HasBulkDataKey As Boolean
        Private _HasFlags As Boolean
        Private _HasSizeOffsetOnDisk As Boolean

        ''' <summary>
        ''' Zero means the game has no such compression flag. The nonzero values differ per game,
        ''' e.g. &amp;H4 for Injustice2_V732_L157, &amp;H1000 for the Mass Effect group and
        ''' &amp;H100 for several Switch builds.
        ''' </summary>
        Private _OodleCompressionFlag As UInt32
        Private _LZ4CompressionFlag As UInt32


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FByteBulkData")
            ' Each Select branch below assigns IsSupported, so this starting value is overwritten
            ' in every case.
            IsSupported = False

            ' Applied before the game switch, and no branch resets these two, so every profile
            ' with file version 266 or higher keeps them. For example, version 266 gives True and
            ' 265 gives False.
            If profile.FileVersion >= 266 Then
                _HasFlags = True
                _HasSizeOffsetOnDisk = True
            End If

            Select Case profile.GameId
                Case GameId.MK_MortalKombatX_V677_L157
                    _HasDiskDataOffset64 = True
                    _HasDiskDataSize64 = True


                    IsSupported = True
                Case GameId.Injustice2_V732_L157
                    _HasDiskDataOffset64 = True
                    _HasDiskDataSize64 = True
                    _OodleCompressionFlag = &H4

                    IsSupported = True

                Case GameId.MortalKombat11_v769L157
                    ' Set explicitly even though False is the default. Unlike MKX and Injustice2
                    ' above, MK11 keeps a 32-bit disk offset and size while sharing the &H4 Oodle
                    ' flag with Injustice2.
                    _HasDiskDataOffset64 = False
                    _HasDiskDataSize64 = False
                    _OodleCompressionFlag = &H4

                    IsSupported = True
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    ' Only the offset is 64-bit here; the disk size stays 32-bit.
                    _HasDiskDataOffset64 = True

                    IsSupported = True
                Case GameId.RocketLeague_V868_L20_21,
                         GameId.RocketLeague_V868_L22,
                         GameId.RocketLeague_V868_L32
                    ' In Rocked League the FByteBulkData serialization is different for different objects
                    ' I don't know how to distinguish between different versions of FByteBulkData there
                    IsSupported = False


                Case GameId.Transformers_V511_L144,
                                        GameId.Transformers_V511_L145,
                                         GameId.Transformers_V537_L174,
                                         GameId.Transformers_V846_L181_OverrideV566

                    ' The Transformers builds are the only ones here that read a bulk data key.
                    _IgnoreSeparateDataFlag = True
                    _HasBulkDataKey = True
                    IsSupported = True

                Case GameId.MagnaCarta_V446_L25
                    IsSupported = False
                Case GameId.APB_V547_L31,
                         GameId.APB_V547_L32
                    ' There is a different struct like FByteBulkData, but harder to decode, skipping for now
                    IsSupported = False
                Case GameId.Borderlands_V595_L58,
                        GameId.BorderlandsTheHandSomeCollection_V884_L46,
                        GameId.Borderlands2VR_V895_L46_OverrideV832
                    ' The Oodle flag &H2 applies only on Switch; other platforms of these games
                    ' keep 0 and are still supported.
                    If profile.Platform = Platforms.Switch Then
                        ' Switch version is compressed with Oodle
                        _OodleCompressionFlag = &H2
                    End If

                    _IgnoreSeparateDataFlag = True
                    IsSupported = True
                Case GameId.MassEffect1_V684_L153,
                         GameId.MassEffectLE1_V684_L171,
                         GameId.MassEffectLE2_V684_L168,
                         GameId.MassEffectLE3_V685_L205
                    ' Set on every platform, unlike the Switch-only cases.
                    _OodleCompressionFlag = &H1000
                    IsSupported = True

                Case GameId.XCom2WarOfTheChosen_V845_L120
                    _OodleCompressionFlag = &H100
                    IsSupported = True
                ' Uses &H100 on Switch rather than the &H2 of the Borderlands group above, even
                ' though that group includes Borderlands2VR, which overrides to version 832.
                Case GameId.Borderlands2_V832_L46
                    If profile.Platform = Platforms.Switch Then
                        ' Switch version is compressed with Oodle
                        _OodleCompressionFlag = &H100
                    End If

                    IsSupported = True

                ' LZ4 compression
                Case GameId.Outlast_V868_L3
                    If profile.Platform = Platforms.Switch Then
                        ' Switch version is compressed with LZ4, PC version has no compression
                        _LZ4CompressionFlag = &H100
                    End If

                    IsSupported = True
                ' Unlike the first Outlast, both Outlast2 builds also use a 64-bit disk offset and
                ' size on every platform, while LZ4 stays Switch-only.
                Case GameId.Outlast2_V882_L66,
                        GameId.Outlast2_V882_L200

                    If profile.Platform = Platforms.Switch Then
                        ' Switch version is compressed with LZ4
                        _LZ4CompressionFlag = &H100
                    End If

                    _HasDiskDataOffset64 = True
                    _HasDiskDataSize64 = True

                    IsSupported = True

                Case GameId.Bioshock3_V727_L78
                    If profile.Platform = Platforms.Switch Then
                        ' Switch version is compressed with LZ4
                        _LZ4CompressionFlag = &H100
                    End If

                    IsSupported = True
                ' Any game not listed is supported with only the version-derived values.
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property IgnoreSeparateDataFlag As Boolean Implements IFByteBulkDataProfile.IgnoreSeparateDataFlag
            Get
                Return _IgnoreSeparateDataFlag
            End Get
        End Property

        Public ReadOnly Property HasDiskDataOffset64 As Boolean Implements IFByteBulkDataProfile.HasDiskDataOffset64
            Get
                Return _HasDiskDataOffset64
            End Get
        End Property

        Public ReadOnly Property HasDiskDataSize64 As Boolean Implements IFByteBulkDataProfile.HasDiskDataSize64
            Get
                Return _HasDiskDataSize64
            End Get
        End Property

        Public ReadOnly Property HasBulkDataKey As Boolean Implements IFByteBulkDataProfile.HasBulkDataKey
            Get
                Return _HasBulkDataKey
            End Get
        End Property

        Public ReadOnly Property HasFlags As Boolean Implements IFByteBulkDataProfile.HasFlags
            Get
                Return _HasFlags
            End Get
        End Property

        Public ReadOnly Property HasSizeOffsetOnDisk As Boolean Implements IFByteBulkDataProfile.HasSizeOffsetOnDisk
            Get
                Return _HasSizeOffsetOnDisk
            End Get
        End Property

        Public ReadOnly Property OodleCompressionFlag As UInt32 Implements IFByteBulkDataProfile.OodleCompressionFlag
            Get
                Return _OodleCompressionFlag
            End Get
        End Property

        Public ReadOnly Property LZ4CompressionFlag As UInt32 Implements IFByteBulkDataProfile.LZ4CompressionFlag
            Get
                Return _LZ4CompressionFlag
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' The implicit conversion requires other to implement IFByteBulkDataProfile, otherwise
            ' it throws InvalidCastException; a Nothing argument fails at the first property
            ' access.
            Dim p2 As IFByteBulkDataProfile = other

            ' Returns False at the first differing value. Only these layout values are compared,
            ' so identical settings give True whichever game produced them.
            If p2.IgnoreSeparateDataFlag <> IgnoreSeparateDataFlag Then
                Return False
            End If

            If p2.HasDiskDataOffset64 <> HasDiskDataOffset64 Then
                Return False
            End If

            If p2.HasDiskDataSize64 <> HasDiskDataSize64 Then
                Return False
            End If

            If p2.HasBulkDataKey <> HasBulkDataKey Then
                Return False
            End If

            If p2.HasFlags <> HasFlags Then
                Return False
            End If

            If p2.HasSizeOffsetOnDisk <> HasSizeOffsetOnDisk Then
                Return False
            End If

            If p2.OodleCompressionFlag <> OodleCompressionFlag Then
                Return False
            End If

            If p2.LZ4CompressionFlag <> LZ4CompressionFlag Then
                Return False
            End If

            Return True
        End Function
    End Class
End Namespace
