' Builds the object-level read settings for a profile id: a nested FPropertyTagProfile made from
' the same id, whether a net index is present, and a count of unknown bytes before the next index.
' The net index follows the file version (322 and up), and game cases clear it. ArePropertiesEqual
' checks the nested profile through its AreEqual, then the two plain values.
Namespace PackageProfiles
  Public Class ObjectProfile
    Inherits ProfileBase
    Implements IObjectProfile


    Public Sub New(profile As PackageProfileId)
      MyBase.New(profile, "Object")

      ' The tag profile is built from the same id as this one, so both describe the same game and
      ' version.
      _FPropertyTag = New FPropertyTagProfile(profile)
      If profile.FileVersion >= 322 Then
        _HasNetIndex = True
      End If

      IsSupported = False

      Select Case profile.GameId


        Case GameId.MK_MortalKombatKompleteEdition_V472_L46, GameId.MK_Injustice_V573_L49, GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
          _HasNetIndex = False
          IsSupported = True
        Case GameId.Murdered_V860_L93
          _HasNetIndex = False
          IsSupported = True
        Case GameId.VanishingOfEthanCarter_V872_L0
          ' This is the only id with a nonzero count; every other id keeps 0.
          _UnknownByteCount_BeforeNextIndex = 8
          IsSupported = True
        Case GameId.DCUniverse_V648_6405
          IsSupported = False
        Case GameId.Batman4ArkhamKnight_V863_L32995
          _HasNetIndex = False
          IsSupported = True
        Case GameId.WWEAllStars_V398_L37
          _HasNetIndex = False
          IsSupported = True
        ' The net index is cleared only on the platform compared against, and support is True on
        ' all platforms.
        Case GameId.DestroyAllHumans_V539_L90
          If profile.Platform = UPK.Utils.GameProfiles.Platforms.PS3 Then
            _HasNetIndex = False
          End If
          IsSupported = True
        Case Else
          IsSupported = True
      End Select
    End Sub

    Public ReadOnly Property FPropertyTag As IFPropertyTagProfile Implements IObjectProfile.FPropertyTag
      Get
        Return _FPropertyTag
      End Get
    End Property
    Public ReadOnly Property UnknownByteCount_BeforeNextIndex As Integer Implements IObjectProfile.UnknownByteCount_BeforeNextIndex
      Get
        Return _UnknownByteCount_BeforeNextIndex
      End Get
    End Property

    Public ReadOnly Property HasNetIndex As Boolean Implements IObjectProfile.HasNetIndex
      Get
        Return _HasNetIndex
      End Get
    End Property
    ''' <summary>
    ''' CType raises InvalidCastException for a profile that does not implement IObjectProfile.
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
      Dim typedOther = CType(other, IObjectProfile)
      If Not FPropertyTag.AreEqual(typedOther.FPropertyTag) Then Return False
      If Not UnknownByteCount_BeforeNextIndex = typedOther.UnknownByteCount_BeforeNextIndex Then Return False
      If Not HasNetIndex = typedOther.HasNetIndex Then Return False
      Return True
    End Function

    Private _FPropertyTag As IFPropertyTagProfile
    Private _UnknownByteCount_BeforeNextIndex As Integer
    Private _HasNetIndex As Boolean
  End Class
End Namespace
