Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects
    ''' <summary>
    ''' One "PoseNode" child of a pose: a "Node" model id and a 16-double "Matrix".
    ''' </summary>
    Public Class ModelPoseNode
        Inherits NodeRecord

        ''' <summary>
        ''' Wraps a record read from a file. The "Node" id is required; a missing matrix reads as
        ''' identity.
        ''' </summary>
        Public Sub New(pose As PoseNode, node As NodeRecord)
            MyBase.New(node)

            _Pose = pose
            _NodeId = GetNode("Node").Properties.OfType(Of Int64Property).First()._value
            _Matrix = System.Numerics.Matrix4x4.Identity

            Dim matrixArray = GetNode("Matrix")?.Properties.OfType(Of DoubleArrayProperty).FirstOrDefault()
            If matrixArray IsNot Nothing Then
                _Matrix = matrixArray.ToMatrix4x4()
            End If
        End Sub

        Public Sub New(pose As PoseNode, nodeId As Long, matrix As System.Numerics.Matrix4x4)
            MyBase.New("PoseNode")

            _Pose = pose
            _NodeId = nodeId
            _Matrix = matrix

            AddNode(Create("Node").AddInt64(nodeId))
            AddNode(Create("Matrix").AddDoubleArray(matrix))
        End Sub

        Public ReadOnly Property Pose As PoseNode

        ''' <summary>
        ''' Id of the posed model.
        ''' </summary>
        Public ReadOnly Property NodeId As Long

        ''' <summary>
        ''' Global matrix of the model in this pose.
        ''' </summary>
        Public ReadOnly Property Matrix As System.Numerics.Matrix4x4

        ''' <summary>
        ''' Set by PoseNode.ResolvePoseNodes.
        ''' </summary>
        Public Property Model As ModelNode

    End Class
End Namespace
