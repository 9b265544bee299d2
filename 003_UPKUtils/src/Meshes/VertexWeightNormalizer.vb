' Turns per-vertex bone weights held as doubles into byte weights that add up to exactly 255
' (MaxByteWeight). NormalizeWeights and PreNormalizeFBXWeights sort the weights ascending,
' directly or through DropExtraWeights, then pass them to NormalizeForUE3, which scales each
' weight and gives the heaviest bone whatever is left. AssignRemainderToRootNode works on weights
' already in byte form and tops up a short total with an extra root-node entry.
Imports System.Runtime.CompilerServices

Namespace Meshes
  Public Class VertexWeightNormalizer

#Region "Fields"
    ''' <summary>
    ''' Upper end of the byte range. NormalizeForUE3 and AssignRemainderToRootNode both make a
    ''' vertex's byte weights add up to this value.
    ''' </summary>
    Private Shared _MaxByteWeight As Byte = Byte.MaxValue
    Private Shared ReadOnly Property MaxByteWeight() As Byte
      Get
        Return _MaxByteWeight
      End Get
    End Property
#End Region

    Public Shared Function PreNormalizeFBXWeights(fbxWeights As IEnumerable(Of IWeighedVertex), perVertexWeightTotal As Double) As IEnumerable(Of IWeighedVertex)
      Return NormalizeForUE3(fbxWeights.OrderBy(Function(x) x.BoneWeightDouble).ToArray, perVertexWeightTotal)
    End Function

    Public Shared Function AssignRemainderToRootNode(fbxWeights As IEnumerable(Of IWeighedVertex), vertexIndex As Integer, rootNodeName As String) As IEnumerable(Of IWeighedVertex)
      Dim totalWeight = fbxWeights.Sum(Function(x) x.BoneWeightByte)
      ' Example: byte weights 100 and 140 sum to 240, so a root entry of 15 is appended, and an
      ' empty input gets a root entry of 255. A total at or above 255 returns the input unchanged.
      If totalWeight < MaxByteWeight Then
        Dim lWeights As New List(Of IWeighedVertex)
        lWeights.AddRange(fbxWeights)
        lWeights.Add(New UE3WeighedVertex(vertexIndex, rootNodeName, MaxByteWeight - CByte(totalWeight)))
        Return lWeights
      End If
      Return fbxWeights
    End Function

    Public Shared Function NormalizeWeights(fbxWeights As IEnumerable(Of IWeighedVertex), maxWeightCount As Integer) As IEnumerable(Of IWeighedVertex)
      Dim droppedWeights = DropExtraWeights(fbxWeights, maxWeightCount, True)
      ' The kept weights are scaled against their own sum, so dropping bones loses no weight:
      ' weights 0.5, 0.3, 0.15 and 0.05 with a limit of 3 keep 0.15, 0.3 and 0.5, scaled over
      ' 0.95.
      Return NormalizeForUE3(droppedWeights, droppedWeights.Sum(Function(x) x.BoneWeightDouble))
    End Function

    Public Shared Function DropExtraWeights(fbxWeights As IEnumerable(Of IWeighedVertex), maxWeightCount As Integer) As IEnumerable(Of IWeighedVertex)
      Return DropExtraWeights(fbxWeights, maxWeightCount, False)
    End Function

    Public Shared Function NormalizeForUE3(sortedWeights As IEnumerable(Of IWeighedVertex), perVertexWeightTotal As Double) As IEnumerable(Of IWeighedVertex)
      Dim lNormalizedWeights As New List(Of UE3WeighedVertex)
      Dim lFixedWeightsUsage As Byte = 0
      ' The input must be sorted ascending so the last entry is the heaviest bone. An empty input
      ' skips the loop and yields an empty list.
      Dim lLastIndex As Integer = sortedWeights.Count - 1
      For i As Integer = 0 To lLastIndex
        Dim bone As IWeighedVertex = sortedWeights(i)
        Dim lFixedWeight As Byte = 0
        If i = lLastIndex Then   ' the biggest influencing bone gets the remainder:
          lFixedWeight = (MaxByteWeight - lFixedWeightsUsage)
        Else
          ' cap the weight at 1.0 before scaling:
          lFixedWeight = CByte(Math.Min(bone.BoneWeightDouble / perVertexWeightTotal, 1.0) * MaxByteWeight)
        End If
        ' Example with a total of 1.0: 0.2 gives 51, 0.3 gives 76.5, which CByte rounds to 76, and
        ' the last bone (0.5) gets 255 - 127 = 128. Entries that come out as 0 are left out.
        lFixedWeightsUsage += lFixedWeight
        If lFixedWeight > 0 Then
          lNormalizedWeights.Add(New UE3WeighedVertex(bone.VertexIndex, bone.BoneName, lFixedWeight))
        End If
      Next
      Return lNormalizedWeights
    End Function

    Private Shared Function DropExtraWeights(fbxWeights As IEnumerable(Of IWeighedVertex), maxWeightCount As Integer, mustSortAsc As Boolean) As IEnumerable(Of IWeighedVertex)
      If fbxWeights.Count > maxWeightCount Then
        ' OrderBy is ascending, so TakeLast keeps the heaviest maxWeightCount weights, still in
        ' ascending order.
        Return fbxWeights.OrderBy(Function(x) x.BoneWeightDouble).TakeLast(maxWeightCount).ToArray
      ElseIf mustSortAsc Then
        Return fbxWeights.OrderBy(Function(x) x.BoneWeightDouble).ToArray
      Else
        Return fbxWeights
      End If
    End Function
  End Class
End Namespace
