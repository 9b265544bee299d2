Namespace Meshes
  ''' <summary>
  ''' Shows entries as "vertex: byteWeight (bone)" in the debugger.
  ''' </summary>
  <DebuggerDisplay("{ToString}")>
  Public MustInherit Class WeighedVertexBase
    Implements IWeighedVertex

#Region "Fields"
    ''' <summary>
    ''' Subclasses supply both weight forms and decide how the double and byte weights relate; the
    ''' base only stores the vertex index and bone name.
    ''' </summary>
    Public MustOverride ReadOnly Property BoneWeightDouble As Double Implements IWeighedVertex.BoneWeightDouble
    Public MustOverride ReadOnly Property BoneWeightByte As Byte Implements IWeighedVertex.BoneWeightByte
    Private _BoneName As String
    Private _VertexIndex As Integer
#End Region

    ''' <summary>
    ''' Both values are stored as given, without any range or null check.
    ''' </summary>
    Sub New(vertexIndex As Integer, boneName As String)
      _VertexIndex = vertexIndex
      _BoneName = boneName
    End Sub

    Public ReadOnly Property BoneName As String Implements IWeighedVertex.BoneName
      Get
        Return _BoneName
      End Get
    End Property

    Public ReadOnly Property VertexIndex As Integer Implements IWeighedVertex.VertexIndex
      Get
        Return _VertexIndex
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' Only the byte weight is shown, so vertex 12 on bone "Spine" with byte weight 255 reads
      ' "12: 255 (Spine)".
      Return $"{VertexIndex}: {BoneWeightByte} ({BoneName})"
    End Function
  End Class
End Namespace
