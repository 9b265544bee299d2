' Carries no layout values for the static mesh color stream, only a support decision: one GameId
' is marked unsupported and every other id is supported.
Namespace PackageProfiles.Meshes
    Public Class FStaticMeshColorStreamProfile
        Inherits ProfileBase
        Implements IFStaticMeshColorStreamProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshColorStream")

            IsSupported = False

            Select Case profile.GameId
                Case GameId.Thief4_V721_L148
                    IsSupported = False
                Case Else
                    IsSupported = True

            End Select

        End Sub

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' Always True once the cast succeeds; DirectCast throws InvalidCastException for any
            ' other profile type.
            Dim p = DirectCast(other, FStaticMeshColorStreamProfile)

            Return True
        End Function

    End Class

End Namespace
