' Decides whether a VJointPos record carries length and size fields for a profile id: file
' versions below 224 have both, and one group of ids adds only the size at any version. Every
' other id is supported apart from two explicit exclusions, and ArePropertiesEqual compares the
' two flags.
Namespace PackageProfiles.Meshes
  Public Class VJointPosProfile
    Inherits ProfileBase
    Implements IVJointPosProfile

    Public Sub New(profile As PackageProfileId)
      MyBase.New(profile, "VJointPos")

      If profile.FileVersion < 224 Then
        _HasLenght = True
        _HasSize = True
      End If

      IsSupported = False

      Select Case profile.GameId
        Case GameId.TomClancyEndWar_V329_L0
          IsSupported = False
        Case GameId.ArmyOf2_V483_L4317
          IsSupported = False
        ' Size without length: at a version of 224 or above, HasSize is True here while HasLenght
        ' stays False.
        Case GameId.AHatInTime_V881_L5, GameId.AHatInTime_V882_L5, GameId.AHatInTime_V888_L5, GameId.AHatInTime_V893_L5
          _HasSize = True
          IsSupported = True
        Case Else
          IsSupported = True
      End Select
    End Sub
    Public ReadOnly Property HasLenght As Boolean Implements IVJointPosProfile.HasLenght
      Get
        Return _HasLenght
      End Get
    End Property
    Public ReadOnly Property HasSize As Boolean Implements IVJointPosProfile.HasSize
      Get
        Return _HasSize
      End Get
    End Property
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
      Dim typedOther = CType(other, IVJointPosProfile)
      If Not typedOther.HasLenght = HasLenght Then Return False
      If Not typedOther.HasSize = HasSize Then Return False
      Return True
    End Function

    Private _HasLenght As Boolean
    Private _HasSize As Boolean
  End Class
End Namespace
