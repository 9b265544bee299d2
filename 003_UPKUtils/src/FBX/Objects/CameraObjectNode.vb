' Builds an FBX Model node of type Camera whose placement and view settings are fixed, so only the
' id differs between instances. Properties70 holds a hard-coded local translation and rotation, a
' scale of 100 on each axis, integer enum and flag values and a 1920 by 1080 aspect. The remaining
' children add the version, layer, take, shading and culling entries also used by the mesh model
' node.
Namespace FBX.Objects
Public Class CameraObjectNode
    Inherits NodeRecord

    Sub New(id As Long)
        MyBase.New("Model")
        Me.AddInt64(id)
        ' The node name and its type string are both Camera, so every instance carries the same
        ' name.
        Me.AddString("Camera", "Model")
        Me.AddString("Camera")
        Me.AddNode(
            NodeRecord.Create("Version").
            AddInt32(232)
        )
        Dim properties As New NodeRecord("Properties70")
        ' These coordinates and angles are constants, so every exported camera gets the same pose
        ' whatever the exported scene contains.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("Lcl Translation", "Lcl Translation", "", "A").
            AddDoubles({735.88916015625, 495.8309326171875, 692.5791015625})
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("Lcl Rotation", "Lcl Rotation", "", "A").
            AddDoubles({22.768804428452686, 142.10832847501666, 34.34849541142803})
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("Lcl Scaling", "Lcl Scaling", "", "A").
            AddDoubles({100.0, 100.0, 100.0})
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("DefaultAttributeIndex", "int", "Integer", "").
            AddInt32(0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("InheritType", "enum", "", "").
            AddInt32(1)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ResolutionMode", "enum", "", "").
            AddInt32(0)
        )
        ' The aspect sizes are written as doubles, while the bool-typed properties below are
        ' written as Int32 values of 1 or 0.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("AspectW", "double", "Number", "").
            AddDouble(1920.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("AspectH", "double", "Number", "").
            AddDouble(1080.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ViewFrustum", "bool", "", "").
            AddInt32(1)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("BackgroundMode", "bool", "", "").
            AddInt32(0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ForegroundTransparent", "bool", "", "").
            AddInt32(1)
        )
        Me.AddNode(properties)
        Me.AddNode(
            NodeRecord.Create("MultiLayer").
            AddInt32(0)
        )
        Me.AddNode(
            NodeRecord.Create("MultiTake").
            AddInt32(0)
        )
        Me.AddNode(
            NodeRecord.Create("Shading").
            AddBool(1)
        )
        Me.AddNode(
            NodeRecord.Create("Culling").
            AddString("CullingOff")
        )
    End Sub
End Class
End Namespace
