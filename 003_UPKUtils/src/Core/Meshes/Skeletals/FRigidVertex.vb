Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
''' <summary>
''' Represents a legacy model vertex associated with a single rigid bone.
''' Unlike other FLegacyVertexBase subclasses, this is the only one that does not utilize weight values.
''' </summary>
Public Class FRigidVertex
    Inherits FLegacyVertexBase

    Sub New()
    End Sub

    Sub New(index As Integer, data As IExtendedGeometryData, tangentFactory As IUE3TangentSpaceFactory, profile As IPackageProfile)
        MyBase.New(index, data, tangentFactory, profile)
    End Sub

    Public Property BoneIndex As Byte
    Public Overrides ReadOnly Property BoneIndices As Byte()
        Get
            Return {BoneIndex, 0, 0, 0}
        End Get
    End Property

    Public Overrides ReadOnly Property BoneWeights As Byte()
        Get
            ' The single bone always carries the full weight of 255, padded to four slots like the
            ' weighted vertex layouts.
            Return {&HFF, 0, 0, 0}
        End Get
    End Property

    Protected Overrides Function GetNumUVSets(profile As IPackageProfile) As Integer
        Return profile.Mesh.FRigidVertex.NumUVSets
    End Function

    Protected Overrides Function GetHasColor(profile As IPackageProfile) As Boolean
        Return profile.Mesh.FRigidVertex.HasColor
    End Function

    Protected Overrides Sub ReadBoneWeightData(reader As IUBinaryReader, profile As IPackageProfile)
        BoneIndex = reader.ReadByte()
    End Sub

    Protected Overrides Sub WriteBoneWeightData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteByte(BoneIndex)
    End Sub

    Protected Overrides Function GetCalculatedBoneWeightDataSize(profile As IPackageProfile) As Long
        ' This must stay equal to the one byte that ReadBoneWeightData and WriteBoneWeightData
        ' handle.
        Return 1
    End Function

    Public Overrides Sub SetBoneWeights(boneIndices As Byte(), boneWeights As Byte())
        ' In REV, the final bone index in the list has the fully assigned weight.
        ' Depending on profile, this bone index may or may not use a different index extension.
        ' Looks like it has something to do with how many bones are assigned to a given fragment. Not yet known.
        For i As Integer = 0 To boneIndices.Count - 1
            ' Only a weight of exactly 255 selects the bone, and the first such entry wins. If no
            ' weight is 255, BoneIndex keeps its old value. boneWeights must be at least as long
            ' as boneIndices.
            If (boneWeights(i) = &HFF) Then
                BoneIndex = boneIndices(i)
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
