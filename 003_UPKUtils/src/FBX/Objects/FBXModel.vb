' Builds and reads the FBX object records for materials and scene models. MaterialNode writes a
' fixed Phong material under a given id and name. ModelNode can wrap an already parsed record,
' taking its id, name and type from the record's leading properties. It can also be created
' through factory methods that add the version, Properties70, shading and culling children for
' null, mesh and bone models. After construction, other code links models into a tree through
' Parent and Children and attaches deformer, pose and geometry, and IsBoneNode, Root and
' GetPoseNode then walk that tree.
Imports System.Numerics
Imports UPK.Utils.Core
Imports UPK.Utils.FBX.Objects.GeometryNodes

Namespace FBX.Objects
Public Class MaterialNode
    Inherits NodeRecord

    ''' <summary>
    ''' Writes the id, the name tagged with the "Material" class and an empty string as the leading
    ''' properties, then the Version, ShadingModel, MultiLayer and Properties70 children. Every
    ''' material built here has the same white diffuse, specular and reflection colors and shininess
    ''' 15; only the id and name vary.
    ''' </summary>
    Public Sub New(materialName As String, id As Long)
        MyBase.New("Material")
        AddInt64(id)
        AddString(materialName, "Material")
        AddString("")

        ''Material: 1203659818 , "Material::dhSG", "", {
        ''	Version: 102
        ''	ShadingModel: "phong"
        ''	Multilayer: 0
        ''		Properties70:  {
        ''			P: "DiffuseColor", "Color", "", "A" , 0.0080000003799796,0.800000011920929,0
        ''			P: "AmbientColor", "Color", "", "A" , 0.0200000004749745,0.0200000004749745,0.0200000004749745
        ''			P: "AmbientFactor", "Number", "", "A" ,0
        ''			P: "SpecularColor", "Color", "", "A" ,0.200000002980232,0.200000002980232,0.200000002980232
        ''			P: "SpecularFactor", "Number", "", "A" ,0.5
        ''			P: "Shininess", "Number", "", "A" ,15
        ''			P: "ShininessExponent", "Number", "", "A" ,15
        ''			P: "ReflectionColor", "Color", "", "A" ,0,0,0
        ''	}
        ''}

        AddNode(NodeRecord.Create("Version").AddInt32(102))
        AddNode(NodeRecord.Create("ShadingModel").AddString("Phong"))
        AddNode(NodeRecord.Create("MultiLayer").AddInt32(0))

        'properties
        Dim prop As New NodeRecord("Properties70")
        prop.AddNode(NodeRecord.Create("P").AddStrings({"DiffuseColor", "Color", "", "A"}).AddDoubles({1, 1, 1}))
        ' Each P entry is four strings followed by its value: three doubles for a color, one for a
        ' number.
        prop.AddNode(NodeRecord.Create("P").AddStrings({"AmbientColor", "Color", "", "A"}).AddDoubles({0.05087608844041824, 0.05087608844041824, 0.05087608844041824}))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"AmbientFactor", "Number", "", "A"}).AddDouble(0))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"SpecularColor", "Color", "", "A"}).AddDoubles({1, 1, 1}))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"SpecularFactor", "Number", "", "A"}).AddDouble(0.5))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"Shininess", "Number", "", "A"}).AddDouble(15))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"ShininessExponent", "Number", "", "A"}).AddDouble(15))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"ReflectionColor", "Color", "", "A"}).AddDoubles({1, 1, 1}))
        AddNode(prop)
    End Sub

End Class

<DebuggerDisplay("{ToString}")>
Public Class ModelNode
    Inherits NodeRecord

    ''' <summary>
    ''' Reads an already parsed record. The first Int64 property becomes Id, and First throws if
    ''' there is none. The first string becomes the name and the second the type; with only one
    ''' string the type stays Nothing and IsNullType stays False.
    ''' </summary>
    Public Sub New(nodeRecord As NodeRecord)
        MyBase.New(nodeRecord)
        _Id = Properties.OfType(Of Properties.Int64Property).First()._value
        Dim stringProperties = Properties.OfType(Of Properties.StringProperty).ToArray()
        If stringProperties.Count > 0 Then
            _ModelName = stringProperties(0).Value1
        End If
        If stringProperties.Count > 1 Then
            _ModelType = stringProperties(1).Value1
            _IsNullType = (ModelType = "Null")
        End If
    End Sub

    ''' <summary>
    ''' Writes id, name (tagged with the "Model" class) and type in the order that the parsing
    ''' constructor reads them back, and caches the same values in the properties.
    ''' </summary>
    Public Sub New(id As Long, modelName As String, modelType As String)
        MyBase.New("Model")
        _Id = id
        _ModelName = modelName
        _ModelType = modelType
        _IsNullType = (modelType = "Null")
        AddInt64(id)
        AddString(modelName, "Model")
        AddString(modelType)
    End Sub

    ''' <summary>
    ''' A Null-type model gets only a zeroed ScalingMax property, plus Shading and Culling children.
    ''' </summary>
    Public Shared Function CreateNullModelNode(meshName As String, id As Long) As ModelNode
        Dim ModelNode = New ModelNode(id, meshName, "Null")
        ModelNode.AddNode(NodeRecord.Create("Version").AddInt32(232))

        Dim prop As NodeRecord = New NodeRecord("Properties70")
        prop.AddNode(NodeRecord.Create("P").AddStrings({"ScalingMax", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ModelNode.AddNode(prop)

        ModelNode.AddNode(NodeRecord.Create("Shading").AddBool(89))
        ModelNode.AddNode(NodeRecord.Create("Culling").AddString("CullingOff"))

        Return ModelNode
    End Function

    ''' <summary>
    ''' A mesh model gets default attribute index 0, InheritType 1, and MultiLayer and MultiTake
    ''' both 0.
    ''' </summary>
    Public Shared Function CreateMeshModelNode(meshName As String, id As Long) As ModelNode
        Dim ModelNode = New ModelNode(id, meshName, "Mesh")
        ModelNode.AddNode(NodeRecord.Create("Version").AddInt32(232))

        Dim prop As NodeRecord = New NodeRecord("Properties70")
        prop.AddNode(NodeRecord.Create("P").AddStrings({"DefaultAttributeIndex", "int", "Integer", ""}).AddInt32(0))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"InheritType", "enum", "", ""}).AddInt32(1))
        ModelNode.AddNode(prop)

        ModelNode.AddNode(NodeRecord.Create("MultiLayer").AddInt32(0))
        ModelNode.AddNode(NodeRecord.Create("MultiTake").AddInt32(0))
        ModelNode.AddNode(NodeRecord.Create("Shading").AddBool(1))
        ModelNode.AddNode(NodeRecord.Create("Culling").AddString("CullingOff"))
        Return ModelNode
    End Function

    ''' <summary>
    ''' The skeleton root is typed Root and every other bone LimbNode. Translation and rotation are
    ''' both optional, and each Lcl entry is written only when its value is supplied.
    ''' </summary>
    Public Shared Function CreateBoneModelNode(id As Long, boneName As String, isRoot As Boolean, translation As FVector, rotation As FQuat) As ModelNode
        Dim ModelNode As ModelNode = Nothing
        If isRoot Then
            ModelNode = New ModelNode(id, boneName, "Root")
        Else
            ModelNode = New ModelNode(id, boneName, "LimbNode")
        End If
        'Model: 1135332416 , "Model::dog_spine", "LimbNode" {
        '    Version: 232
        '        Properties70:  {
        '            P: "ScalingMax", "Vector3D", "Vector", "",0,0,0
        '            P: "DefaultAttributeIndex", "int", "Integer", "",0
        '            P: "Lcl Translation", "Lcl Translation", "", "A", 0, 70.5563506165271, 30.2040910722198
        '            P: "Lcl Rotation", "Lcl Rotation", "", "A", 0, -5.1489014760395, -0.060769263313494
        '        }
        '        Shading: T
        '    Culling: "CullingOff"
        '}
        ModelNode.AddNode(NodeRecord.Create("Version").AddInt32(232))

        Dim prop As NodeRecord = New NodeRecord("Properties70")
        prop.AddNode(NodeRecord.Create("P").AddStrings({"ScalingMax", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        prop.AddNode(NodeRecord.Create("P").AddStrings({"DefaultAttributeIndex", "int", "Integer", ""}).AddInt32(0))
        ' A translation that is Nothing or reports IsNull is skipped. Y is negated, as
        ' VerticesNode does for positions, so (1, 2, 3) is written as 1, -2, 3.
        If translation IsNot Nothing AndAlso Not translation.IsNull Then
            prop.AddNode(NodeRecord.Create("P").AddStrings({"Lcl Translation", "Lcl Translation", "", "A"}).AddDoubles({translation.X, translation.Y * -1, translation.Z}))
        End If
        If rotation IsNot Nothing Then
            ' ToRollPitchYaw turns the quaternion into three values, which are written unchanged
            ' as X, Y, Z.
            Dim rpy = rotation.ToRollPitchYaw()
            prop.AddNode(NodeRecord.Create("P").AddStrings({"Lcl Rotation", "Lcl Rotation", "", "A"}).AddDoubles({rpy.X, rpy.Y, rpy.Z}))
        End If
        ModelNode.AddNode(prop)

        ModelNode.AddNode(NodeRecord.Create("Shading").AddBool(89))
        ModelNode.AddNode(NodeRecord.Create("Culling").AddString("CullingOff"))

        Return ModelNode
    End Function

    Public ReadOnly Property Id As Long

    Public ReadOnly Property ModelName As String

    Public ReadOnly Property ModelType As String

    Public ReadOnly Property IsNullType As Boolean

    Public ReadOnly Property HasTranslation As Boolean

    Public ReadOnly Property HasRotation As Boolean

    ''' <summary>
    ''' Neither constructor sets Deformer, PoseModelNode, Geometry, Parent or Children; code that
    ''' links the objects assigns them later.
    ''' </summary>
    Public Property Deformer As DeformerNode

    Public Property PoseModelNode As ModelPoseNode

    Public Property Geometry As GeometryNode

    Public Property Parent As ModelNode

    Public Property Children As New List(Of ModelNode)

    ''' <summary>
    ''' Root and LimbNode models are always bones, and any type other than Null, Root or LimbNode
    ''' never is. A Null model counts as a bone only when none of its children is a Mesh or a Null,
    ''' so a Null that groups a mesh or nests another Null is not a bone.
    ''' </summary>
    Public ReadOnly Property IsBoneNode As Boolean
        Get
            If ModelType = "Null" Then
                If Not (Children.Any(Function(x) (x.ModelType = "Mesh")) OrElse
                           Children.Any(Function(x) (x.ModelType = "Null"))) Then
                    Return True
                End If
            ElseIf (ModelType = "Root") Then
                Return True
            ElseIf (ModelType = "LimbNode") Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Follows Parent links up to the model that has no parent. The chain must not loop, or the
    ''' recursion never ends.
    ''' </summary>
    Public ReadOnly Property Root As ModelNode
        Get
            If Parent Is Nothing Then
                Return Me
            End If
            Return Parent.Root
        End Get
    End Property

    ''' <summary>
    ''' Searches depth-first. This model's own pose wins; otherwise children are tried in list order
    ''' and the first pose found is returned. The result is Nothing when no model in the subtree has
    ''' a pose.
    ''' </summary>
    Public Function GetPoseNode() As PoseNode
        If Me.PoseModelNode IsNot Nothing Then
            Return Me.PoseModelNode.Pose
        Else
            For Each child As ModelNode In Me.Children
                Dim result As PoseNode = child.GetPoseNode()
                If result IsNot Nothing Then
                    Return result
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Used by the DebuggerDisplay attribute, giving text such as Model 5 'spine' (LimbNode).
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"Model {Id} '{ModelName}' ({ModelType})"
    End Function
End Class
End Namespace
