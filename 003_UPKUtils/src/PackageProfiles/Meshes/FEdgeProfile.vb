Imports UPK.Utils.GameProfiles

Namespace PackageProfiles.Meshes
''' <summary>
''' Chooses the width of an edge's int_A and int_B values: Int16 for the one listed id, Int32 for
''' every other id.
''' </summary>
Public Class FEdgeProfile : Inherits ProfileBase : Implements IFEdgeProfile

    Public Sub New(profile As PackageProfileId)
        MyBase.New(profile, "FEdge")

        ' Both cases assign IsSupported, so every id ends up supported.
        IsSupported = False

        Select Case profile.GameId
            ' This is the only place HasInt16Values becomes True.
            Case GameId.Batman_V576_L21
                '.. \Batman\Binaries\Win32\Batman.exe 0x012f0f30
                _HasInt16Values = True

                IsSupported = True
            Case Else
                IsSupported = True
        End Select

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Gets whether or not to use int16 values for short int_A and int_B. False will use int32 instead.
    ''' </summary>
    ''' <value>
    ''' True if int_A/B are Int16 values.
    ''' </value>
    Public ReadOnly Property HasInt16Values As Boolean Implements IFEdgeProfile.HasInt16Values

#End Region
#Region "Methods"

    ''' <summary>
    ''' Compares the properties of one profile to another False indicates a change
    ''' Useful for comparing 2 profiles per version of something to create a combined profile.
    ''' </summary>
    ''' <param name="other">
    ''' The other profile.
    ''' </param>
    ''' <returns>
    ''' True if all property values are equal; otherwise, False.
    ''' </returns>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean

        ' Only HasInt16Values is compared, so a new property must be added here. An argument that
        ' is not an IFEdgeProfile throws.
        Return Not DirectCast(other, IFEdgeProfile).HasInt16Values <> HasInt16Values

    End Function

#End Region

End Class
End Namespace
