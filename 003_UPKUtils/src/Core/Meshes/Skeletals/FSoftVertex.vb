' Represents a skinned vertex with four bone influences, each made of an index byte and a weight
' byte. It overrides the bone-data members of its base vertex type and takes the UV set count and
' whether there is a color from the profile. Both read layouts end with four-entry index and
' weight arrays in memory, so writing can follow whichever layout the profile selects.
Imports UPK.Utils.Meshes
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
  Public Class FSoftVertex
    Inherits FLegacyVertexBase

    Private _BoneIndices() As Byte

    Public Overrides ReadOnly Property BoneIndices() As Byte()
      Get
        Return _BoneIndices
      End Get
    End Property

    Private _BoneWeights() As Byte

    Public Overrides ReadOnly Property BoneWeights() As Byte()
      Get
        Return _BoneWeights
      End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal index As Integer, ByVal data As IExtendedGeometryData, ByVal tangentFactory As IUE3TangentSpaceFactory, ByVal profile As IPackageProfile)
      MyBase.New(index, data, tangentFactory, profile)
    End Sub

    Protected Overrides Sub ReadBoneWeightData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
      ' The separate layout stores four indices and then four weights. The other layout
      ' interleaves them as index and weight pairs, so the loop rebuilds the two arrays one byte
      ' at a time.
      If profile.Mesh.FSoftVertex.HasSeparateInfluenceIndexAndWeightArrays Then
        Me._BoneIndices = reader.ReadBytes(4)
        Me._BoneWeights = reader.ReadBytes(4)
      Else
        Me._BoneIndices = New Byte() {}
        Me._BoneWeights = New Byte() {}

        For i = 0 To 3
          Me._BoneIndices = Me._BoneIndices.Append(reader.ReadByte()).ToArray()
          Me._BoneWeights = Me._BoneWeights.Append(reader.ReadByte()).ToArray()
        Next
      End If
    End Sub

    Protected Overrides Sub WriteBoneWeightData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
      If profile.Mesh.FSoftVertex.HasSeparateInfluenceIndexAndWeightArrays Then
        writer.WriteBytes(Me._BoneIndices)
        writer.WriteBytes(Me._BoneWeights)
      Else
        ' Indexes 0 to 3 directly, so both arrays need at least four entries, including arrays set
        ' through SetBoneWeights.
        For i = 0 To 3
          writer.WriteByte(Me._BoneIndices(i))
          writer.WriteByte(Me._BoneWeights(i))
        Next
      End If
    End Sub

    Protected Overrides Function GetCalculatedBoneWeightDataSize(ByVal profile As IPackageProfile) As Long
      ' Four influences of one index byte and one weight byte each, which is 8 bytes in either
      ' layout.
      Return 4 * 1 * 2
    End Function

    Protected Overrides Function GetNumUVSets(ByVal profile As IPackageProfile) As Integer
      Return profile.Mesh.FSoftVertex.NumUVSets
    End Function

    Protected Overrides Function GetHasColor(ByVal profile As IPackageProfile) As Boolean
      Return profile.Mesh.FSoftVertex.HasColor
    End Function

    ''' <summary>
    ''' Stores the given arrays themselves, not copies, so later changes the caller makes to them
    ''' show up in this vertex.
    ''' </summary>
    Public Overrides Sub SetBoneWeights(ByVal boneIndices() As Byte, ByVal boneWeights() As Byte)
      Me._BoneIndices = boneIndices
      Me._BoneWeights = boneWeights
    End Sub
  End Class
End Namespace
