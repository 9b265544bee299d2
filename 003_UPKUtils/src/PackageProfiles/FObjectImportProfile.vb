' Picks two import-entry flags by game id and marks the profile supported. Every branch, including
' Case Else, sets IsSupported to True, so the initial False never survives. Only
' MK_MortalKombatX_V677_L157 and MortalKombat11_v769L157 turn on a flag, one each, and every other
' game keeps both False. ArePropertiesEqual compares the two flags.
Namespace PackageProfiles
    Public Class FObjectImportProfile
        Inherits ProfileBase
        Implements IFObjectImportProfile

#Region "Properties"
        Private _HasUnknownGuidAfterObjectName As Boolean

        Private _HasTypeAndPackageShortNamesAfterName As Boolean
#End Region

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FObjectImport")
            IsSupported = False

            Select Case profile.GameId
                Case GameId.MK_MortalKombatX_V677_L157
                    _HasUnknownGuidAfterObjectName = True
                    IsSupported = True
                Case GameId.MortalKombat11_v769L157
                    _HasTypeAndPackageShortNamesAfterName = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

#Region "Properties"
        Public ReadOnly Property HasUnknownGuidAfterObjectName As Boolean Implements IFObjectImportProfile.HasUnknownGuidAfterObjectName
            Get
                Return _HasUnknownGuidAfterObjectName
            End Get
        End Property

        Public ReadOnly Property HasTypeAndPackageShortNamesAfterName As Boolean Implements IFObjectImportProfile.HasTypeAndPackageShortNamesAfterName
            Get
                Return _HasTypeAndPackageShortNamesAfterName
            End Get
        End Property
#End Region

#Region "Methods"
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' A profile that does not implement IFObjectImportProfile makes this conversion throw
            ' InvalidCastException. Otherwise, the first differing flag returns False and matching
            ' flags return True.
            Dim typedOther As IFObjectImportProfile = other
            If Me.HasUnknownGuidAfterObjectName <> typedOther.HasUnknownGuidAfterObjectName Then
                Return False
            ElseIf Me.HasTypeAndPackageShortNamesAfterName <> typedOther.HasTypeAndPackageShortNamesAfterName Then
                Return False
            Else
                ArePropertiesEqual = True
            End If
        End Function
#End Region

    End Class
End Namespace
