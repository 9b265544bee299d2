' Chooses how a name index is laid out for a package: a trailing Int32 suffix from file version
' 343 up, and a packed 13-bit suffix with 19-bit offset for one game id. The settings are fixed at
' construction and are compared through ArePropertiesEqual.
Imports UPK.Utils.GameProfiles
Namespace PackageProfiles
    Public Class UNameIndexProfile
        Inherits ProfileBase
        Implements IUNameIndexProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "UNameIndex")
            ' Example: FileVersion 343 gives HasSuffixInt32 True, while 342 leaves it False.
            If profile.FileVersion >= 343 Then
                Me._HasSuffixInt32 = True
            End If
            Me.IsSupported = False
            ' Both branches end with IsSupported True, so every game id counts as supported.
            Select Case profile.GameId
                Case GameId.TomClancyR6Vegas2_V241_L71
                    Me._Has13BitSuffix19BitOffset = True
                    Me.IsSupported = True
                Case Else
                    Me.IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasSuffixInt32 As Boolean Implements IUNameIndexProfile.HasSuffixInt32
            Get
                Return Me._HasSuffixInt32
            End Get
        End Property
        Private _HasSuffixInt32 As Boolean
        Public ReadOnly Property Has13BitSuffix19BitOffset As Boolean Implements IUNameIndexProfile.Has13BitSuffix19BitOffset
            Get
                Return Me._Has13BitSuffix19BitOffset
            End Get
        End Property
        Private _Has13BitSuffix19BitOffset As Boolean

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' Throws InvalidCastException if other does not implement IUNameIndexProfile; equality
            ' then rests on HasSuffixInt32 alone.
            Dim otherProfile As IUNameIndexProfile = CType(other, IUNameIndexProfile)
            If Me.HasSuffixInt32 <> otherProfile.HasSuffixInt32 Then
                Return False
            End If
            Return True
        End Function
    End Class
End Namespace
