' Decides one layout switch for bulk arrays, HasElementSize. The package file version turns it on
' at 453 or later, and a GameId Select then forces it on or off for the games it lists. Every
' branch marks the profile supported, and ArePropertiesEqual compares only this flag.
Namespace PackageProfiles
Public Class TBulkArrayProfile
    Inherits ProfileBase
    Implements ITBulkArrayProfile

#Region "Private Fields"
    Private _HasElementSize As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property HasElementSize As Boolean Implements ITBulkArrayProfile.HasElementSize
        Get
            Return _HasElementSize
        End Get
    End Property

#End Region

#Region "Constructoor"
    Public Sub New(profile As PackageProfileId)
        MyBase.New(profile, "BulkArrayProfile")

        ' Cleared here, but every case below, Case Else included, sets it to True, so construction
        ' always ends with the profile supported.
        IsSupported = False
        If profile.FileVersion >= 453 Then
            _HasElementSize = True
        End If

        Select Case profile.GameId
            Case GameId.A51_V377_L25
                ' The first cases force the flag on whatever the 453 threshold decided. The
                ' grouped ids further down force it off even at file version 453 or later.
                _HasElementSize = True
                IsSupported = True
            Case GameId.Strangle_V375_L25
                _HasElementSize = True
                IsSupported = True
            Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                _HasElementSize = True
                IsSupported = True
            Case GameId.DestroyAllHumans_V455_L90
                _HasElementSize = False
                IsSupported = True
            Case GameId.MK_MortalKombatVsDCUniverse_V402_L30,
                 GameId.MK_MortalKombatKompleteEdition_V472_L46,
                 GameId.MK_Injustice_V573_L49,
                 GameId.MK_MortalKombatX_V677_L157,
                 GameId.Injustice2_V732_L157,
                 GameId.MortalKombat11_v769L157
                _HasElementSize = False
                IsSupported = True
            Case Else
                IsSupported = True
        End Select
    End Sub
#End Region

#Region "Base Methods"
    ''' <summary>
    ''' Compare the properties of the other profile
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean

        ' The DirectCast relies on AreEqual's type check having run first. IsSupported has already
        ' been compared by AreEqual, so only the flag remains.
        If DirectCast(other, ITBulkArrayProfile).HasElementSize <> Me.HasElementSize Then
            Return False
        End If

        Return True
    End Function

#End Region

End Class
End Namespace
