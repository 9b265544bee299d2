Namespace FBX.Definitions
''' <summary>
''' Root of the definitions block. Count is fixed at 246 rather than computed from the ObjectType
''' entries.
''' </summary>
Public Class DefinitionsNode
    Inherits NodeRecord

    ''' <summary>
    ''' Builds the root record named "Definitions" with two children, Version and Count. It takes no
    ''' arguments and adds no ObjectType records, so none of the ObjectType classes below are
    ''' attached here.
    ''' </summary>
    Public Sub New()
        MyBase.New("Definitions")

        ' Each value gets its own child record made by Create, and AddNode receives the result of
        ' the chain. Version and Count therefore become two separate children rather than two
        ' values on the root.
        AddNode(Create("Version").AddInt32(100))
        ' No ObjectType class in this namespace reads or updates this literal.
        AddNode(Create("Count").AddInt32(246))
    End Sub
End Class

''' <summary>
''' Deformer entry carries only a count and no property template.
''' </summary>
Public Class DefomerDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' count is written straight into the Count child with no check, so 0 or a negative number
    ''' passes through unchanged. For example, New DefomerDefinitionNode(3) yields an ObjectType
    ''' record holding the string "Deformer" and one child, Count, holding 3.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        ' The type name is a value on the record itself, not a child. Every ObjectType class in
        ' this namespace has the same layout: the name string first, then a Count child, then an
        ' optional PropertyTemplate child.
        AddString("Deformer")
        AddNode(Create("Count").AddInt32(count))
    End Sub
End Class

''' <summary>
''' Count is fixed at 1 whatever the number of meshes exported.
''' </summary>
Public Class GeometryDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' Unlike the Material, Model, Texture and Video constructors, which also build templates, this
    ''' one takes no count.
    ''' </summary>
    Public Sub New()
        MyBase.New("ObjectType")

        AddString("Geometry")
        AddNode(Create("Count").AddInt32(1))
        ' Despite its local name, this template record is attached to this node at the end of the
        ' constructor, after its Properties70 child has been filled.
        Dim unusedPropertyTemplate = New NodeRecord("PropertyTemplate")
        unusedPropertyTemplate.AddString("FbxMesh")
        Dim unusedPropertys = New NodeRecord("Properties70")
        ' Each P record holds name, type, label and flags strings followed by its value; an "A"
        ' flag marks the property as animatable.
        unusedPropertys.AddNode(Create("P").AddStrings({"Color", "ColorRGB", "Color", ""}).AddDoubles({0.8, 0.8, 0.8}))
        ' BBoxMin and BBoxMax both default to the origin, so the default bounding box is a single
        ' point.
        unusedPropertys.AddNode(Create("P").AddStrings({"BBoxMin", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"BBoxMax", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ' The visibility flag and both shadow flags default to 1 rather than 0.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"Primary Visibility", "bool", "", ""}).AddInt32(1))
        unusedPropertys.AddNode(Create("P").AddStrings({"Casts Shadows", "bool", "", ""}).AddInt32(1))
        unusedPropertys.AddNode(Create("P").AddStrings({"Receive Shadows", "bool", "", ""}).AddInt32(1))

        ' The nesting is three levels deep: this ObjectType holds PropertyTemplate, which holds
        ' Properties70, which holds the P records.
        unusedPropertyTemplate.AddNode(unusedPropertys)
        AddNode(unusedPropertyTemplate)
    End Sub
End Class

Public Class GlobalSettingsDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' Only a count, taken from the caller, with no template.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("GlobalSettings")
        AddNode(Create("Count").AddInt32(count))
    End Sub
End Class

Public Class MaterialDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' This has the same layout as the Geometry entry, but Count comes from the caller and the
    ''' template is a Phong surface template holding 24 P records.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("Material")
        AddNode(Create("Count").AddInt32(count))
        ' Template values are the defaults a reader applies to any property a material does not
        ' write itself.
        Dim unusedPropertyTemplate = New NodeRecord("PropertyTemplate")
        ' The class name string on the template marks which object class its Properties70 defaults
        ' belong to.
        unusedPropertyTemplate.AddString("FbxSurfacePhong")
        Dim unusedPropertys = New NodeRecord("Properties70")

        ' A KString value is passed as a fifth string instead of a numeric value.
        unusedPropertys.AddNode(Create("P").AddStrings({"ShadingModel", "KString", "", "", "Phong"}))
        ' bool properties are written as Int32 0 or 1.
        unusedPropertys.AddNode(Create("P").AddStrings({"MultiLayer", "bool", "", ""}).AddInt32(0))
        ' Material colours use the type "Color" with an empty label and the "A" flag. The
        ' displacement colours further down use the type "ColorRGB" with the label "Color" and no
        ' flag, so a new property should copy the pair used by its own group.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"EmissiveColor", "Color", "", "A"}).AddDoubles({0, 0, 0}))
        ' Every Factor in this template is 1 except TransparencyFactor.
        unusedPropertys.AddNode(Create("P").AddStrings({"EmissiveFactor", "Number", "", "A"}).AddDouble(1))
        ' Ambient defaults to 0.2 on each channel and diffuse to 0.8, the same 0.8 grey that the
        ' Geometry template uses for Color.
        unusedPropertys.AddNode(Create("P").AddStrings({"AmbientColor", "Color", "", "A"}).AddDoubles(
            {0.2, 0.2, 0.2}))
        unusedPropertys.AddNode(Create("P").AddStrings({"AmbientFactor", "Number", "", "A"}).AddDouble(1))
        unusedPropertys.AddNode(Create("P").AddStrings({"DiffuseColor", "Color", "", "A"}).AddDoubles(
            {0.8, 0.8, 0.8}))
        unusedPropertys.AddNode(Create("P").AddStrings({"DiffuseFactor", "Number", "", "A"}).AddDouble(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TransparentColor", "Color", "", "A"}).AddDoubles({0, 0, 0}))
        ' TransparencyFactor 0 together with Opacity 1 keeps materials fully opaque by default.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TransparencyFactor", "Number", "", "A"}).AddDouble(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"Opacity", "Number", "", "A"}).AddDouble(1))
        ' NormalMap and Bump default to the zero vector and use the "Vector3D" type, the "Vector"
        ' label and no animatable flag.
        unusedPropertys.AddNode(Create("P").AddStrings({"NormalMap", "Vector3D", "Vector", ""}).AddDoubles(
            {0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"Bump", "Vector3D", "Vector", ""}).AddDoubles(
            {0, 0, 0}))
        ' Numeric properties appear in two spellings here. The animatable factors use "Number" as
        ' the type with an empty label, while the bump and displacement factors use "double" as
        ' the type with "Number" as the label.
        unusedPropertys.AddNode(Create("P").AddStrings({"BumpFactor", "double", "Number", ""}).AddDouble(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"DisplacementColor", "ColorRGB", "Color", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"DisplacementFactor", "double", "Number", ""}).
            AddDouble(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"VectorDisplacementColor", "ColorRGB", "Color", ""}).AddDoubles(
                {0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"VectorDisplacementFactor", "double", "Number", ""}).
            AddDouble(1))
        ' The specular colour matches the ambient colour at 0.2 per channel.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"SpecularColor", "Color", "", "A"}).AddDoubles({0.2, 0.2, 0.2}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"SpecularFactor", "Number", "", "A"}).AddDouble(1))
        ' Shininess and ShininessExponent are both written as 20.
        unusedPropertys.AddNode(Create("P").AddStrings({"Shininess", "Number", "", "A"}).AddDouble(20))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ShininessExponent", "Number", "", "A"}).AddDouble(20))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ReflectionColor", "Color", "", "A"}).AddDoubles({0, 0, 0}))
        ' ReflectionFactor is the last of the 24 P records, counted from ShadingModel.
        unusedPropertys.AddNode(Create("P").AddStrings({"ReflectionFactor", "Number", "", "A"}).AddDouble(1))

        ' The template is filled completely before being attached. This happens after the Count
        ' child was added near the top of the constructor.
        unusedPropertyTemplate.AddNode(unusedPropertys)
        AddNode(unusedPropertyTemplate)
    End Sub
End Class

''' <summary>
''' Template for model nodes: every transform limit, stiffness and damping value is off or zero.
''' </summary>
Public Class ModelDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' As in the other constructors, count goes unchecked into Count. New ModelDefinitionNode(2)
    ''' gives the name "Model", Count 2, and an "FbxNode" template whose Properties70 holds the
    ''' transform, limit, damping and display defaults below.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("Model")
        AddNode(Create("Count").AddInt32(count))
        Dim unusedPropertyTemplate = New NodeRecord("PropertyTemplate")
        unusedPropertyTemplate.AddString("FbxNode")
        Dim unusedPropertys = New NodeRecord("Properties70")

        ' enum properties are written as Int32 indexes.
        unusedPropertys.AddNode(Create("P").AddStrings({"QuaternionInterpolate", "enum", "", ""}).AddInt32(0))
        ' The four offset and pivot vectors all start at the origin.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationOffset", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationPivot", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ScalingOffset", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ScalingPivot", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ' Translation, Rotation and Scaling each follow the same pattern: an Active bool, Min and
        ' Max vectors, and six per-axis bools. All the bools are 0 here.
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationActive", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TranslationMin", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TranslationMax", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMinX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMinY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMinZ", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMaxX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMaxY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"TranslationMaxZ", "bool", "", ""}).AddInt32(0))
        ' RotationOrder, InheritType and QuaternionInterpolate are enums, and each is written as
        ' index 0.
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationOrder", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationSpaceForLimitOnly", "bool", "", ""}).AddInt32(0))
        ' The three rotation stiffness values, the twelve damping range and strength values and
        ' the three preferred angles are all "double"/"Number" properties set to 0.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationStiffnessX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationStiffnessY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationStiffnessZ", "double", "Number", ""}).AddDouble(0))
        ' AxisLen, at 10, is the only non-zero "double" property in this template.
        unusedPropertys.AddNode(Create("P").AddStrings({"AxisLen", "double", "Number", ""}).AddDouble(10))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PreRotation", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PostRotation", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ' Rotation limits repeat the translation pattern.
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationActive", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationMin", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"RotationMax", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMinX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMinY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMinZ", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMaxX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMaxY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"RotationMaxZ", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"InheritType", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingActive", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ScalingMin", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ' ScalingMax defaults to 1 on each axis while ScalingMin stays 0; the limits stay inactive
        ' because ScalingActive is 0.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ScalingMax", "Vector3D", "Vector", ""}).AddDoubles({1, 1, 1}))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMinX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMinY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMinZ", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMaxX", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMaxY", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ScalingMaxZ", "bool", "", ""}).AddInt32(0))
        ' GeometricTranslation and GeometricRotation default to zero. Together with
        ' GeometricScaling at 1, the three geometric values form an identity transform.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"GeometricTranslation", "Vector3D", "Vector", ""}).AddDoubles(
                {0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"GeometricRotation", "Vector3D", "Vector", ""}).AddDoubles({0, 0, 0}))
        ' Scaling defaults are 1 per axis; a 0 would collapse the mesh to a point.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"GeometricScaling", "Vector3D", "Vector", ""}).AddDoubles({1, 1, 1}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampRangeX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampRangeY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampRangeZ", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampRangeX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampRangeY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampRangeZ", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampStrengthX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampStrengthY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MinDampStrengthZ", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampStrengthX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampStrengthY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"MaxDampStrengthZ", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PreferedAngleX", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PreferedAngleY", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PreferedAngleZ", "double", "Number", ""}).AddDouble(0))
        ' object properties carry no value, only the four header strings.
        unusedPropertys.AddNode(Create("P").AddStrings({"LookAtProperty", "object", "", ""}))
        unusedPropertys.AddNode(Create("P").AddStrings({"UpVectorProperty", "object", "", ""}))
        ' Show and NegativePercentShapeSupport default to 1; Freeze and LODBox default to 0.
        unusedPropertys.AddNode(Create("P").AddStrings({"Show", "bool", "", ""}).AddInt32(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"NegativePercentShapeSupport", "bool", "", ""}).AddInt32(1))
        ' DefaultAttributeIndex is the only "int"/"Integer" property in this template and the only
        ' negative default, written as an Int32 -1.
        unusedPropertys.AddNode(Create("P").AddStrings({"DefaultAttributeIndex", "int", "Integer", ""}).
            AddInt32(-1))
        unusedPropertys.AddNode(Create("P").AddStrings({"Freeze", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"LODBox", "bool", "", ""}).AddInt32(0))
        ' Local transform properties repeat their name as the type string and are flagged
        ' animatable.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"Lcl Translation", "Lcl Translation", "", "A"}).AddDoubles(
                {0, 0, 0}))
        ' Lcl Rotation starts at zero on all three axes, like Lcl Translation.
        unusedPropertys.AddNode(Create("P").AddStrings({"Lcl Rotation", "Lcl Rotation", "", "A"}).AddDoubles(
            {0, 0, 0}))
        ' Local scaling defaults to 1 per axis for the same reason as GeometricScaling.
        unusedPropertys.AddNode(Create("P").AddStrings({"Lcl Scaling", "Lcl Scaling", "", "A"}).AddDoubles(
            {1, 1, 1}))
        ' The type string here also repeats the property name, but unlike the Lcl properties it
        ' has no "A" flag and holds an Int32 1 rather than three doubles.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"Visibility Inheritance", "Visibility Inheritance", "",
                                   ""}).AddInt32(1))

        unusedPropertyTemplate.AddNode(unusedPropertys)
        AddNode(unusedPropertyTemplate)
    End Sub
End Class

Public Class NodeAttributeDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' No template is built, so the record holds only the type name and Count.
    ''' </summary>
    Public Sub New()
        MyBase.New("ObjectType")

        AddString("NodeAttribute")
        ' Count is fixed at 80, unlike most ObjectType nodes, which take it from the caller.
        AddNode(Create("Count").AddInt32(80))
    End Sub
End Class

Public Class PoseDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' The caller's count is used and no template is built. A count of 0 still emits the ObjectType
    ''' record, with Count 0.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("Pose")
        AddNode(Create("Count").AddInt32(count))
    End Sub
End Class

Public Class TextureDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' With count 4, this yields the name "Texture", Count 4, and an "FbxFileTexture" template
    ''' holding 17 P records.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("Texture")
        AddNode(Create("Count").AddInt32(count))
        Dim unusedPropertyTemplate = New NodeRecord("PropertyTemplate")
        unusedPropertyTemplate.AddString("FbxFileTexture")
        Dim unusedPropertys = New NodeRecord("Properties70")

        unusedPropertys.AddNode(
            Create("P").AddStrings({"TextureTypeUse", "enum", "", ""}).AddInt32(0))
        ' The enum indexes are literals (2 for AlphaSource, 1 for CurrentTextureBlendMode, 0 for
        ' the other enums); nothing in this code looks them up or derives them.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"AlphaSource", "enum", "", ""}).AddInt32(2))
        ' Texture alpha is a double set to 1, while PremultiplyAlpha is a bool also written as 1.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"Texture alpha", "double", "Number", ""}).AddDouble(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"PremultiplyAlpha", "bool", "", ""}).AddInt32(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"CurrentTextureBlendMode", "enum", "", ""}).AddInt32(1))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"CurrentMappingType", "enum", "", ""}).AddInt32(0))
        ' The UV set name is a KString given as the fifth string.
        unusedPropertys.AddNode(Create("P").AddStrings({"UVSet", "KString", "", "", "default"}))
        ' Both wrap modes use index 0, so U and V default alike.
        unusedPropertys.AddNode(Create("P").AddStrings({"WrapModeU", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"WrapModeV", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"UVSwap", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"Translation", "Vector3D", "Vector", ""}).
            AddDoubles({0, 0, 0}))
        unusedPropertys.AddNode(Create("P").AddStrings({"Rotation", "Vector3D", "Vector", ""}).AddDoubles(
            {0, 0, 0}))
        ' Scaling defaults to 1 per axis so an untouched texture maps unscaled.
        unusedPropertys.AddNode(Create("P").AddStrings({"Scaling", "Vector3D", "Vector", ""}).AddDoubles(
            {1, 1, 1}))
        ' Both texture pivots default to the origin, as do Translation and Rotation above.
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TextureRotationPivot", "Vector3D", "Vector", ""}).AddDoubles(
                {0, 0, 0}))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"TextureScalingPivot", "Vector3D", "Vector", ""}).AddDoubles(
                {0, 0, 0}))
        ' UseMaterial and UseMipMap are both written as 0.
        unusedPropertys.AddNode(Create("P").AddStrings({"UseMaterial", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"UseMipMap", "bool", "", ""}).AddInt32(0))

        unusedPropertyTemplate.AddNode(unusedPropertys)
        AddNode(unusedPropertyTemplate)
    End Sub
End Class

''' <summary>
''' Video template where every setting is zero or empty.
''' </summary>
Public Class VideoDefinitionNode
    Inherits NodeRecord

    ''' <summary>
    ''' This builds a Video ObjectType with the caller's unchecked count and an "FbxVideo" template
    ''' holding 15 P records.
    ''' </summary>
    Public Sub New(count As Integer)
        MyBase.New("ObjectType")

        AddString("Video")
        AddNode(Create("Count").AddInt32(count))
        Dim unusedPropertyTemplate = New NodeRecord("PropertyTemplate")
        unusedPropertyTemplate.AddString("FbxVideo")
        Dim unusedPropertys = New NodeRecord("Properties70")

        ' Width and Height are "int"/"Integer" properties written as Int32 0.
        unusedPropertys.AddNode(Create("P").AddStrings({"Width", "int", "Integer", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"Height", "int", "Integer", ""}).AddInt32(0))
        ' Path is a KString with an empty value in the fifth string.
        unusedPropertys.AddNode(Create("P").AddStrings({"Path", "KString", "Url", "", ""}))
        unusedPropertys.AddNode(Create("P").AddStrings({"AccessMode", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"StartFrame", "int", "Integer", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"StopFrame", "int", "Integer", ""}).AddInt32(0))
        ' KTime values are written as Int64.
        unusedPropertys.AddNode(Create("P").AddStrings({"Offset", "KTime", "Time", ""}).AddInt64(0L))
        ' PlaySpeed is a double written as 0, as is FrameRate below.
        unusedPropertys.AddNode(Create("P").AddStrings({"PlaySpeed", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"FreeRunning", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"Loop", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"InterlaceMode", "enum", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"ImageSequence", "bool", "", ""}).AddInt32(0))
        unusedPropertys.AddNode(
            Create("P").AddStrings({"ImageSequenceOffset", "int", "Integer", ""}).AddInt32(0))
        ' FrameRate and LastFrame close the template, both at zero.
        unusedPropertys.AddNode(Create("P").AddStrings({"FrameRate", "double", "Number", ""}).AddDouble(0))
        unusedPropertys.AddNode(Create("P").AddStrings({"LastFrame", "int", "Integer", ""}).AddInt32(0))

        ' As in the other templates, Properties70 is attached only after every P record has been
        ' added, and the template is added to this node as the last step.
        unusedPropertyTemplate.AddNode(unusedPropertys)
        AddNode(unusedPropertyTemplate)
    End Sub
End Class

End Namespace
