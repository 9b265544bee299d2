
' Builds a two-way lookup between bone names and their positions in the original bone sequence.
' Only bones with a non-zero byte weight in the vertex weighting data are included, plus the first
' bone that has no parent. Both local dictionaries are filled in step, so each name/index pair is
' entered in both directions, and they are published through the properties only at the end.
Namespace Meshes
Public Class BoneMap
    Implements IBoneMap

    Public Sub New(vertexBoneWeights As IReadOnlyDictionary(Of Integer, IEnumerable(Of IWeighedVertex)), originalBones As IEnumerable(Of IBone))
        Dim boneNameToIndexLocal As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
        Dim indexToBoneNameLocal As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()

        Dim originalBonesList As List(Of IBone) = originalBones.ToList()
        If originalBones.Any Then
            ' Weights that round to byte 0 are dropped: 0.001 * 255 = 0.255 becomes 0, so that
            ' bone is left out unless it is the root.
            Dim skinnedBones As String() = vertexBoneWeights.SelectMany(Function(x) x.Value) _
                                                                .ToArray _
                                                                .Where(Function(x) x.BoneWeightByte > 0) _
                                                                .Select(Function(x) x.BoneName) _
                                                                .Distinct().ToArray
            For Each skinnedBone In skinnedBones
                ' Matching is by name, taking the first bone with that name; the stored index is
                ' that bone's position in the original order.
                Dim originalBone = originalBones.FirstOrDefault(Function(x) x.Name = skinnedBone)
                If originalBone Is Nothing Then
                    Throw New NotSupportedException($"Cannot import FBX: Bone '{skinnedBone}' not found in SkeletalMesh")
                Else
                    Dim index As Integer = originalBonesList.IndexOf(originalBone)
                    boneNameToIndexLocal.Add(skinnedBone, index)
                    indexToBoneNameLocal.Add(index, skinnedBone)
                End If
            Next
        End If

        ' The root is added even if no vertex uses it. It is skipped when already mapped as a
        ' skinned bone, which avoids a duplicate-key error on Add.
        Dim fbxBones = originalBones.FirstOrDefault(Function(x) x.Parent Is Nothing)
        If fbxBones IsNot Nothing Then
            If Not boneNameToIndexLocal.ContainsKey(fbxBones.Name) Then
                Dim index As Integer = originalBonesList.IndexOf(fbxBones)
                boneNameToIndexLocal.Add(fbxBones.Name, index)
                indexToBoneNameLocal.Add(index, fbxBones.Name)
            End If
        End If
        BoneNameToIndex = boneNameToIndexLocal
        IndexToBoneName = indexToBoneNameLocal
    End Sub

    Public Property BoneNameToIndex As IDictionary(Of String, Integer) Implements IBoneMap.BoneNameToIndex

    Public Property IndexToBoneName As IDictionary(Of Integer, String) Implements IBoneMap.IndexToBoneName
End Class
End Namespace
