Namespace FBX.Objects
''' <summary>
''' Builds a fixed camera as an FBX NodeAttribute record: the id and two strings are its own values,
''' and the camera settings follow as child nodes.
''' </summary>
Public Class CameraNodeAttribute
    Inherits NodeAttribute

    ''' <summary>
    ''' Only the id varies; every instance describes the same fixed camera, named "Camera".
    ''' </summary>
    Sub New(id As Long)
        ' The base constructor runs first and takes the id, so the id comes before the two strings
        ' that follow.
        MyBase.New(id)
        ' The two-argument overload pairs the object name "Camera" with its class "NodeAttribute".
        ' The single "Camera" on the next line is the attribute's subtype, which TypeFlags repeats
        ' further down.
        Me.AddString("Camera", "NodeAttribute")
        Me.AddString("Camera")
        ' Each P child holds a property name, a type, a label and a flag string, followed by its
        ' values. The flag "A" marks the property as animatable, and an empty flag means it is
        ' not.
        Dim properties As New NodeRecord("Properties70")
        ' Must equal the Position node below and Lcl Translation in CameraObjectNode.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("Position", "Vector", "", "A").
            AddDoubles({735.88916015625, 495.8309326171875, 692.5791015625})
        )
        ' This is a unit vector, since 0.324² + 0.895² + 0.305² = 0.105 + 0.802 + 0.093 = 1.0. It
        ' is also perpendicular to LookAt, because (-0.324)(-0.686) + 0 + (-0.305)(0.728) = 0.222
        ' - 0.222 = 0.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("UpVector", "Vector", "", "A").
            AddDoubles({-0.32401347160339355, 0.8953956365585327, -0.305420845746994})
        )
        ' InterestPosition minus Position is (-0.686, 0, 0.728), the unit LookAt direction written
        ' below.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("InterestPosition", "Vector", "", "A").
            AddDoubles({735.2032470703125, 495.8309326171875, 693.3067626953125})
        )
        ' The background colour is RGB black.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("BackgroundColor", "Color", "", "A").
            AddDoubles({0, 0, 0})
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("DisplayTurnTableIcon", "bool", "", "").
            AddInt32(1)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("AspectRatioMode", "enum", "", "").
            AddInt32(2)
        )
        ' These are the output resolution in pixels. SafeAreaAspectRatio below is derived from
        ' them, so change the three together.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("AspectWidth", "double", "Number", "").
            AddDouble(1920.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("AspectHeight", "double", "Number", "").
            AddDouble(1080.0)
        )
        ' Film size in inches: 36 / 25.4 = 1.417 here and 24 / 25.4 = 0.945 for FilmHeight.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FilmWidth", "double", "Number", "").
            AddDouble(1.4173228346456692)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FilmHeight", "double", "Number", "").
            AddDouble(0.9448818897637795)
        )
        ' FilmWidth / FilmHeight = 1.417 / 0.945 = 1.5.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FilmAspectRatio", "double", "Number", "").
            AddDouble(1.5)
        )
        ' Zero offsets keep the film gate centred on the lens axis.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FilmOffsetX", "double", "Number", "A").
            AddDouble(0.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FilmOffsetY", "double", "Number", "A").
            AddDouble(0.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ApertureMode", "enum", "", "").
            AddInt32(3)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("GateFit", "enum", "", "").
            AddInt32(2)
        )
        ' Horizontal angle for 36 mm film at the 50 mm focal length: 2 * atan(36 / 100) = 39.6
        ' degrees.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FieldOfView", "FieldOfView", "", "A").
            AddDouble(39.597755335771296)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FieldOfViewX", "FieldOfViewX", "", "A").
            AddDouble(39.597755335771296)
        )
        ' Vertical angle: 2 * atan(24 / 100) = 27.0 degrees.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FieldOfViewY", "FieldOfViewY", "", "A").
            AddDouble(26.991466429975517)
        )
        ' Changing the focal length or film size means recomputing the three field-of-view values
        ' above.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FocalLength", "double", "Number", "A").
            AddDouble(50.0)
        )
        ' 1920 / 1080, from AspectWidth and AspectHeight.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("SafeAreaAspectRatio", "double", "Number", "").
            AddDouble(1.7777777777777777)
        )
        ' The focus distance is far beyond FarPlane.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FocusDistance", "double", "Number", "").
            AddDouble(1000000.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("OrthoZoom", "double", "Number", "").
            AddDouble(7.314285755157471)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("NearPlane", "double", "Number", "").
            AddDouble(10.000000149011612)
        )
        ' FarPlane and BackPlaneDistance both hold 10000. Nothing in the code keeps the two equal.
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("FarPlane", "double", "Number", "").
            AddDouble(10000.0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("BackPlaneDistance", "double", "Number", "A").
            AddDouble(10000.0)
        )
        ' Properties70 is added only after all of its P children are built, so it is complete when
        ' it is attached to the attribute.
        Me.AddNode(properties)
        ' This matches the "Camera" subtype string given to the constructor.
        Me.AddNode(
            NodeRecord.Create("TypeFlags").
            AddString("Camera")
        )
        Me.AddNode(
            NodeRecord.Create("GeometryVersion").
            AddInt32(124)
        )
        ' These three numbers must be kept identical by hand.
        Me.AddNode(
            NodeRecord.Create("Position").
            AddDoubles({735.88916015625, 495.8309326171875, 692.5791015625})
        )
        ' Same vector as UpVector; the two copies are not tied together.
        Me.AddNode(
            NodeRecord.Create("Up").
            AddDoubles({-0.32401347160339355, 0.8953956365585327, -0.305420845746994})
        )
        ' LookAt is a unit direction, since 0.686² + 0.728² = 0.470 + 0.530 = 1.0. Its Y value of
        ' -6e-08 is effectively zero, so the camera looks horizontally.
        Me.AddNode(
            NodeRecord.Create("LookAt").
            AddDoubles({-0.6859207153320312, -6e-08, 0.727676272392273})
        )
        Me.AddNode(
            NodeRecord.Create("ShowInfoOnMoving").
            AddInt32(1)
        )
        Me.AddNode(
            NodeRecord.Create("ShowAudio").
            AddInt32(0)
        )
        ' The audio colour is RGB green.
        Me.AddNode(
            NodeRecord.Create("AudioColor").
            AddDoubles({0, 1, 0})
        )
        ' This integer flag is separate from the OrthoZoom property, which holds 7.314. Changing
        ' one does not affect the other.
        Me.AddNode(
            NodeRecord.Create("CameraOrthoZoom").
            AddInt32(1)
        )
    End Sub
End Class
End Namespace
