' Selects which parts of a vertex influences record are present based on file version, then lets
' three game ids adjust the result; every game id ends up supported. The version rules yield at
' most one mapping form: the newer mapping from version 808, or the legacy one from 609 through
' 807. The game cases only clear or swap flags. Sections, chunks, the required-bones byte array
' and usage each turn on at their own threshold. ArePropertiesEqual compares all eight flags.
Namespace PackageProfiles.Meshes

    Public Class FSkeletalMeshVertexInfluencesProfile
        Inherits ProfileBase
        Implements IFSkeletalMeshVertexInfluencesProfile


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSkeletalMeshVertexInfluences")
            ' Below 609 neither mapping flag is set. For example, version 806 gives the legacy
            ' mapping plus the extra byte, version 700 the legacy mapping alone, and version 808
            ' only the newer mapping.
            If profile.FileVersion >= 609 Then
                If profile.FileVersion >= 808 Then
                    _HasVertexInfluenceMapping = True
                Else
                    ' The extra byte is set only for versions 806 and 807, and only together with
                    ' the legacy mapping.
                    If profile.FileVersion >= 806 Then
                        _HasUnknownByteBeforeLegacyMapping = True
                    End If
                    _HasLegacyVertexInfluenceMapping = True
                End If
            End If
            ' These thresholds are independent of each other. For example, version 710 gets
            ' sections, chunks and the byte array but not usage, which needs 715.
            If profile.FileVersion >= 700 Then
                _HasSections = True
                _HasChunks = True
            End If
            If profile.FileVersion >= 708 Then
                _HasRequiredBonesByteArray = True
            End If
            If profile.FileVersion >= 715 Then
                _HasUsage = True
            End If
            IsSupported = False
            Select Case profile.GameId
                ' Keeps the legacy mapping from the version rule but drops the extra byte.
                Case GameId.Batman3Gangland_V806_L102
                    _HasUnknownByteBeforeLegacyMapping = False
                    IsSupported = True
                ' Clears every mapping flag, so this id reads neither mapping form whatever its
                ' version.
                Case GameId.Transformers_V846_L181_OverrideV566
                    _HasVertexInfluenceMapping = False
                    _HasUnknownByteBeforeLegacyMapping = False
                    _HasLegacyVertexInfluenceMapping = False
                    IsSupported = True
                ' Swaps the required-bones byte array for the Int32 array; no other id sets the
                ' Int32 flag.
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    _HasRequiredBonesByteArray = False
                    _HasRequiredBonesInt32Array = True
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasVertexInfluenceMapping As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasVertexInfluenceMapping

        ''' <summary>
        ''' In between HasVertexInfluenceMapping and HasLegacyVertexInfluenceMapping
        ''' </summary>
        Public ReadOnly Property HasUnknownByteBeforeLegacyMapping As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasUnknownByteBeforeLegacyMapping


        Public ReadOnly Property HasLegacyVertexInfluenceMapping As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasLegacyVertexInfluenceMapping

        Public ReadOnly Property HasSections As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasSections

        Public ReadOnly Property HasChunks As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasChunks

        Public ReadOnly Property HasRequiredBonesByteArray As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasRequiredBonesByteArray

        Public ReadOnly Property HasRequiredBonesInt32Array As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasRequiredBonesInt32Array

        Public ReadOnly Property HasUsage As Boolean Implements IFSkeletalMeshVertexInfluencesProfile.HasUsage

        ''' <summary>
        ''' Returns False at the first differing flag; other must implement the interface or
        ''' DirectCast throws InvalidCastException.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFSkeletalMeshVertexInfluencesProfile = DirectCast(other, IFSkeletalMeshVertexInfluencesProfile)
            If p.HasVertexInfluenceMapping <> Me.HasVertexInfluenceMapping Then Return False
            If p.HasUnknownByteBeforeLegacyMapping <> Me.HasUnknownByteBeforeLegacyMapping Then Return False
            If p.HasLegacyVertexInfluenceMapping <> Me.HasLegacyVertexInfluenceMapping Then Return False
            If p.HasSections <> Me.HasSections Then Return False
            If p.HasChunks <> Me.HasChunks Then Return False
            If p.HasRequiredBonesByteArray <> Me.HasRequiredBonesByteArray Then Return False
            If p.HasRequiredBonesInt32Array <> Me.HasRequiredBonesInt32Array Then Return False
            If p.HasUsage <> Me.HasUsage Then Return False
            Return True
        End Function
    End Class
End Namespace
