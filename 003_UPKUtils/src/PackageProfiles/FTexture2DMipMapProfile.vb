' Selects, by game id, four flags for texture mip map entries and marks the profile supported.
' Every branch, including Case Else, ends with IsSupported True, so no game id is rejected. Games
' outside the listed branches keep all four flags False. ArePropertiesEqual compares the four
' flags with another mip map profile.
Namespace PackageProfiles
    Public Class FTexture2DMipMapProfile
        Inherits ProfileBase
        Implements IFTexture2DMipMapProfile

#Region "Properties"
        Private _HasX360GammaData As Boolean

        Private _HasUnknownZeroSizeStorage As Boolean

        Private _HasUnknownInt64 As Boolean

        Private _HasIndex As Boolean

#End Region

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FTexture2DMipMap")
            IsSupported = False

            ' There are no version thresholds here, so two profiles with the same game id always
            ' get the same flags.
            Select Case profile.GameId
                Case GameId.TomClancyR6Vegas2_V241_L71
                    _HasUnknownZeroSizeStorage = True
                    IsSupported = True
                Case GameId.Wheelman_V390_L32,
                    GameId.AlphaProtocol_V539_L91
                    _HasX360GammaData = True
                    IsSupported = True
                ' This is the only branch that turns on two flags together. The other listed
                ' branches set one flag each.
                Case GameId.MortalKombat11_v769L157
                    _HasUnknownInt64 = True
                    _HasIndex = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select

        End Sub

#Region "Properties"
        Public ReadOnly Property HasX360GammaData As Boolean Implements IFTexture2DMipMapProfile.HasX360GammaData
            Get
                Return _HasX360GammaData
            End Get
        End Property

        Public ReadOnly Property HasUnknownZeroSizeStorage As Boolean Implements IFTexture2DMipMapProfile.HasUnknownZeroSizeStorage
            Get
                Return _HasUnknownZeroSizeStorage
            End Get
        End Property

        Public ReadOnly Property HasUnknownInt64 As Boolean Implements IFTexture2DMipMapProfile.HasUnknownInt64
            Get
                Return _HasUnknownInt64
            End Get
        End Property

        Public ReadOnly Property HasIndex As Boolean Implements IFTexture2DMipMapProfile.HasIndex
            Get
                Return _HasIndex
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Compares HasX360GammaData, HasUnknownZeroSizeStorage, HasUnknownInt64 and HasIndex. The conversion of other throws
        ''' InvalidCastException if it does not implement IFTexture2DMipMapProfile.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim typedOther As IFTexture2DMipMapProfile = other
            If HasX360GammaData <> typedOther.HasX360GammaData Then
                Return False
            ElseIf HasUnknownZeroSizeStorage <> typedOther.HasUnknownZeroSizeStorage Then
                Return False
            ElseIf HasUnknownInt64 <> typedOther.HasUnknownInt64 Then
                Return False
            ElseIf HasIndex <> typedOther.HasIndex Then
                Return False
            Else
                ' Reached only after all four comparisons match, and the assignment to the
                ' function name makes the result True.
                ArePropertiesEqual = True
            End If
        End Function
#End Region

    End Class
End Namespace
