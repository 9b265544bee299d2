Imports UPK.Utils.FBX.Properties
Imports UPK.Utils.Meshes

Namespace FBX.Objects
    ''' <summary>
    ''' A "Pose" object (the bind pose): one PoseNode child per posed model, each with the model id
    ''' and its global matrix.
    ''' </summary>
    <DebuggerDisplay("{IdString}")>
    Public Class PoseNode
        Inherits NodeRecord

        Private ReadOnly _poseNodes As List(Of ModelPoseNode)

        ''' <summary>
        ''' Wraps a record read from a file. The pose nodes are linked to their models only by
        ''' ResolvePoseNodes.
        ''' </summary>
        Public Sub New(node As NodeRecord)
            MyBase.New(node)

            _Id = Properties.OfType(Of Int64Property).First()._value
            _poseNodes = GetNodes("PoseNode").Select(Function(x) New ModelPoseNode(Me, x)).ToList()
        End Sub

        ''' <summary>
        ''' Builds the bind pose of the root null model (identity) and of every bone. boneIds must
        ''' follow the order of bones.
        ''' </summary>
        Public Sub New(poseId As Long, objectName As String, rootNullId As Long, bones As IEnumerable(Of IBone), boneIds As IEnumerable(Of Long))
            MyBase.New("Pose")

            _Id = poseId
            _poseNodes = New List(Of ModelPoseNode)

            AddInt64(poseId)
            AddString(objectName, "Pose")
            AddString("BindPose")

            AddNode(Create("Type").AddString("BindPose"))
            AddNode(Create("Version").AddInt32(100))
            AddNode(Create("NbPoseNodes").AddInt32(bones.Count() + 1))

            _poseNodes.Add(New ModelPoseNode(Me, rootNullId, System.Numerics.Matrix4x4.Identity))
            For i As Integer = 0 To bones.Count() - 1
                _poseNodes.Add(New ModelPoseNode(Me, boneIds(i), bones(i).GetFBXTransformMatrix()))
            Next

            AddNodes(_poseNodes)
        End Sub

        Public ReadOnly Property Id As Long

        ''' <summary>
        ''' The pose nodes whose model is a bone (see ModelNode.IsBoneNode). Evaluated on each call,
        ''' because IsBoneNode depends on the model hierarchy, which is built after
        ''' ResolvePoseNodes.
        ''' </summary>
        Public ReadOnly Property BonePoseNodes As IEnumerable(Of ModelPoseNode)
            Get
                Return _poseNodes.Where(Function(x) x.Model IsNot Nothing AndAlso x.Model.IsBoneNode).ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Links each pose node and its model both ways; a pose node whose model id is not among
        ''' modelNodes keeps no model.
        ''' </summary>
        Public Sub ResolvePoseNodes(modelNodes As IEnumerable(Of ModelNode))
            For Each poseNode In _poseNodes
                Dim model = modelNodes.FirstOrDefault(Function(x) x.Id = poseNode.NodeId)
                If model IsNot Nothing Then
                    poseNode.Model = model
                    model.PoseModelNode = poseNode
                End If
            Next
        End Sub

    End Class
End Namespace
