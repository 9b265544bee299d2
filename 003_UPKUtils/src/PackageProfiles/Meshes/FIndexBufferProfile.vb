' Builds the read options for an index buffer from a package's file version; every game id ends up
' supported. Packages below version 297 get HasUnknownInt32 set, and all newer packages leave it
' False.
Namespace PackageProfiles.Meshes
    Public Class FIndexBufferProfile
        Inherits ProfileBase
        Implements IFIndexBufferProfile

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FIndexBuffer")
            If profile.FileVersion < 297 Then
                _HasUnknownInt32 = True
            End If
            IsSupported = False
            Select Case profile.GameId
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasUnknownInt32 As Boolean Implements IFIndexBufferProfile.HasUnknownInt32

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' DirectCast throws InvalidCastException when other does not implement
            ' IFIndexBufferProfile, so only like profiles can be compared.
            Dim p As IFIndexBufferProfile = DirectCast(other, IFIndexBufferProfile)
            If p.HasUnknownInt32 <> Me.HasUnknownInt32 Then Return False
            Return True
        End Function
    End Class
End Namespace
