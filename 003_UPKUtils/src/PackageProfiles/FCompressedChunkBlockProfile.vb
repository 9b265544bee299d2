' Chooses per game whether a compressed chunk block stores its uncompressed size and disk size as
' 64-bit values. Only MKX, Injustice2 and MK11 turn both on; every other game keeps both False and
' is still marked supported. ArePropertiesEqual compares the two flags.
Namespace PackageProfiles
    Public Class FCompressedChunkBlockProfile
        Inherits ProfileBase
        Implements IFCompressedChunkBlockProfile

        Private _HasUncompressedSize64 As Boolean
        Private _HasDiskSize64 As Boolean


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FCompressedChunkBlockProfile")
            IsSupported = False

            Select Case profile.GameId
                Case GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157,
                        GameId.MortalKombat11_v769L157

                    ' The same three games also get a 64-bit block size and a pad Int32 in
                    ' FCompressedChunkHeaderProfile.
                    _HasUncompressedSize64 = True
                    _HasDiskSize64 = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasUncompressedSize64 As Boolean Implements IFCompressedChunkBlockProfile.HasUncompressedSize64
            Get
                Return _HasUncompressedSize64
            End Get
        End Property

        Public ReadOnly Property HasDiskSize64 As Boolean Implements IFCompressedChunkBlockProfile.HasDiskSize64
            Get
                Return _HasDiskSize64
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' other must implement IFCompressedChunkBlockProfile, because the implicit conversion
            ' throws InvalidCastException otherwise.
            Dim p2 As IFCompressedChunkBlockProfile = other

            If HasUncompressedSize64 <> p2.HasUncompressedSize64 Then
                Return False
            End If

            If HasDiskSize64 <> p2.HasDiskSize64 Then
                Return False
            End If

            Return True
        End Function
    End Class
End Namespace
