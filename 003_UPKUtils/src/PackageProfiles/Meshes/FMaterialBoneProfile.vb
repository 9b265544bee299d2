' Decides how a material bone record is laid out for a given game. HasBone defaults to True and
' both int-array flags default to False, and four listed game ids flip all three. Every game id
' ends up supported, because both Select branches set IsSupported True. ArePropertiesEqual
' compares profiles on these three flags.
Namespace PackageProfiles.Meshes

    Public Class FMaterialBoneProfile
        Inherits ProfileBase
        Implements IFMaterialBoneProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FMaterialBone")
            IsSupported = False
            Select Case profile.GameId
                Case GameId.DmC_V845_L4,
                         GameId.RiseOfTheTombRaider_v120_L51,
                         GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157
                    ' For these ids the bone is dropped and both arrays are read instead. Any
                    ' other id keeps HasBone True from the initializer and has no arrays.
                    _HasBone = False
                    _HasF1intArray = True
                    _HasF2intArray = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasBone As Boolean = True Implements IFMaterialBoneProfile.HasBone

        Public ReadOnly Property HasF1intArray As Boolean Implements IFMaterialBoneProfile.HasF1intArray

        Public ReadOnly Property HasF2intArray As Boolean Implements IFMaterialBoneProfile.HasF2intArray

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFMaterialBoneProfile = DirectCast(other, IFMaterialBoneProfile)
            If p.HasBone <> Me.HasBone Then Return False
            If p.HasF1intArray <> Me.HasF1intArray Then Return False
            If p.HasF2intArray <> Me.HasF2intArray Then Return False
            Return True
        End Function
    End Class
End Namespace
