Imports UPK.Explorer.Packages.Objects
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Explorer.Packages.Objects.Properties.Arrays
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties

''' <summary>
''' Job "edit object properties": the Properties tab (Objects.Properties.MainViewModel, PropertyFactory) with the
''' value editor of each property kind set as the user sets it; the package editor saves them into the copy.
''' </summary>
Public Class EditObjectPropertiesTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so the explorer is started before
    ''' every test in this class.
    ''' </summary>
    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>
    ''' Each Single becomes its four BitConverter bytes in the machine's byte order, so Floats(1, 2,
    ''' 3) gives the 12 bytes that back the Vector "Offset" below.
    ''' </summary>
    Friend Shared Function Floats(ParamArray values As Single()) As Byte()
        Return values.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray()
    End Function

    ''' <summary>
    ''' Works like Floats but for Integer. Integers(0, 0, 0) is the 12-byte Rotator body, and
    ''' Integers(2) is the element count at the head of "Layers".
    ''' </summary>
    Friend Shared Function Integers(ParamArray values As Integer()) As Byte()
        Return values.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray()
    End Function

    ''' <summary>A group "Group1" holding a material instance "Mat" with one property of each editable kind, and "Thing".</summary>
    Friend Shared Function PropertyPackage() As TestPackageBuilder
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Group1", {})
        ' One array element is a property list holding only "Weight", with the first four bytes
        ' that Properties writes dropped.
        Dim item = Function(weight As Integer) builder.Properties(builder.IntProperty("Weight", weight)).Skip(4).ToArray()
        ' Box "Bounds" is six floats, Min 0,0,0 and Max 1,1,1, plus the byte 1 shown later as
        ' IsValid. "Layers" is count 2 followed by the elements Weight 5 and Weight 6. "Priority"
        ' is a one-byte ByteProperty whose enum name is "None", with value 2.
        builder.AddExport("MaterialInstanceConstant", "Mat", builder.Properties(
            builder.IntProperty("Count", 3), builder.FloatProperty("Scale", 1.5F), builder.BoolProperty("bLit", False), builder.ByteProperty("Blend", "EBlendMode", "BLEND_Opaque"),
            builder.StringProperty("Label", "Short"), builder.NameProperty("Kind", "Stone"), builder.ObjectProperty("Diffuse", group),
            builder.StructProperty("Offset", "Vector", Floats(1, 2, 3)), builder.StructProperty("Turn", "Rotator", Integers(0, 0, 0)),
            builder.StructProperty("Tint", "Color", {1, 2, 3, 4}), builder.StructProperty("Bounds", "Box", Floats(0, 0, 0, 1, 1, 1).Concat({CByte(1)}).ToArray()),
            builder.Tag("Layers", "ArrayProperty", Integers(2).Concat(item(5)).Concat(item(6)).ToArray()),
            builder.Tag("Priority", "ByteProperty", builder.NameReference("None").Concat({CByte(2)}).ToArray(), size:=1)), group)
        ' Added after Group1 and Mat, so Thing is export 2. The "Exports[2]: Thing" assertion
        ' relies on this.
        builder.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Return builder
    End Function


    ''' <summary>
    ''' Renders each property as Name=ValueString, the form that every assertion compares against.
    ''' </summary>
    Private Shared Function Shown(package As IPackageAdapter, name As String) As String()
        Return package.GetObject(package.ObjectExports.First(Function(x) x.ObjectName.ToString() = name)).ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub EditEachPropertyKindSavesIntoCopy()
        Dim editor = ExplorerCalls.OpenFile(PropertyPackage().Write(Path.Combine(TestPackages.NewFolder(), "Props.upk")))
        ' The name pickers choose from the names table, so the new names are added there first.
        EditPackageTests.AddName(editor, "Granite", False)
        ' The enum picker for "Blend" can only offer names already in the table, just like
        ' "Granite".
        EditPackageTests.AddName(editor, "BLEND_Masked", False)
        Dim material = editor.Open("Mat")

        material.Editor(Of IntViewModel)("Count").IntValue = -7
        material.Editor(Of FloatViewModel)("Scale").FloatValue = 0.25F
        material.Editor(Of BoolAsByteViewModel)("bLit").BoolValue = True
        ' The answer is arranged before the EditCommand click, because that click opens the name
        ' picker.
        editor.PickName("BLEND_Masked")
        ExplorerCalls.Click(material.Editor(Of EnumWithNameViewModel)("Blend").EnumValue.EditCommand).Wait()
        ' The enum name here is "None", so the editor takes a raw byte. Stored 2 becomes 9, which
        ' shows as "Priority=9".
        material.Editor(Of EnumWithByteViewModel)("Priority").EnumValue.ByteValue = 9
        ' "Short" grows to a 19-character string, so Mat's serialized data gets longer and must
        ' still read back.
        material.Editor(Of StringViewModel)("Label").StringValue = "A much longer label"
        ' The picked number is shown one lower: number 3 comes out as "Granite_2".
        editor.PickName("Granite", 3)
        ExplorerCalls.Click(material.Editor(Of NameViewModel)("Kind").EditCommand).Wait()
        ' After this, Diffuse points to export 2 rather than Group1.
        editor.PickExport("Thing")
        ExplorerCalls.Click(material.Editor(Of ObjectReferenceViewModel)("Diffuse").EditCommand).Wait()
        Dim offset = material.Editor(Of VectorViewModel)("Offset")
        offset.XValue = 4
        offset.YValue = 5
        offset.ZValue = 6
        Dim turn = material.Editor(Of RotatorViewModel)("Turn")
        ' Rotator values are shown as degrees, for example "Pitch:90°".
        turn.PitchValue = 90
        turn.YawValue = 180
        turn.RollValue = -90
        Dim tint = material.Editor(Of ColorViewModel)("Tint")
        ' Shown alpha first, then red, green, blue in hex: 255,10,20,30 gives "#FF0A141E".
        tint.RValue = 10
        tint.GValue = 20
        tint.BValue = 30
        tint.AValue = 255
        ' The Box editor lists Min, Max and IsValid in that order, so index 1 is Max and index 2
        ' is the IsValid byte.
        Dim bounds = material.Editor(Of BoxViewModel)("Bounds").Properties.Cast(Of NamedEditableValueViewModel)().ToArray()
        Dim boundsMax = DirectCast(bounds(1).Content, VectorViewModel)
        boundsMax.XValue = 2
        boundsMax.YValue = 2
        boundsMax.ZValue = 2
        DirectCast(bounds(2).Content, BoolAsByteViewModel).BoolValue = False
        ' Items(1) is the second element (Weight 6). Its only property is set to 60.
        Dim layers = material.Properties.Properties.OfType(Of ArrayPropertyViewModel)().Single()
        Dim layer = DirectCast(layers.Items(1).Content, ObjectPropertyCollectionViewModel).Properties.Cast(Of EditablePropertyViewModel)().Single()
        DirectCast(layer.Content, IntViewModel).IntValue = 60

        ' The edits are saved into a copy and reopened, so the checks read what was actually
        ' written.
        Dim copy = ExplorerCalls.OpenFile(editor.SaveCopy()).Package

        ' The array value string is empty, so the element values are checked below instead.
        Assert.Equal({"Count=-7", "Scale=0.25", "bLit=1", "Blend=BLEND_Masked", "Label=A much longer label", "Kind=Granite_2",
                      "Diffuse=Exports[2]: Thing (ObjectRedirector)", "Offset=X:4, Y:5 Z:6", "Turn=Pitch:90°, Yaw:180°, Roll:-90°", "Tint=#FF0A141E",
                      "Bounds=Min X:0, Y:0 Z:0, Max X:2, Y:2 Z:2, IsValid 0", "Layers=", "Priority=9"}, Shown(copy, "Mat"))
        ' Export 1 is Mat, because Group1 comes first.
        Dim savedLayers = copy.GetObject(copy.ObjectExports(1)).ObjectProperties.OfType(Of FObjectObjectArrayPropertyAdapter)().Single()
        ' The first element stays 5 and only the edited one changes, to 60.
        Assert.Equal({5, 60}, savedLayers.Items.Select(Function(x) x.Properties.Values.OfType(Of FObjectIntPropertyAdapter)().Single().Value))
    End Sub

    ''' <summary>An object of a class without its own adapter keeps the data after its properties when one grows.</summary>
    <Fact>
    Public Sub GrownPropertyKeepsTheDataAfterIt()
        Dim builder As New TestPackageBuilder()
        ' The four bytes 9 8 7 6 follow the property list and are not properties themselves.
        builder.AddExport("Emitter", "Fx", builder.Properties(builder.StringProperty("Label", "Short")).Concat({CByte(9), CByte(8), CByte(7), CByte(6)}).ToArray())
        builder.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Dim editor = ExplorerCalls.OpenFile(builder.Write(Path.Combine(TestPackages.NewFolder(), "Fx.upk")))
        ' Grows from 5 to 11 characters, pushing the trailing bytes further along.
        editor.Open("Fx").Editor(Of StringViewModel)("Label").StringValue = "Much longer"

        Dim copyFile = editor.SaveCopy()
        Dim copy = ExplorerCalls.OpenFile(copyFile).Package

        Dim bytes = File.ReadAllBytes(copyFile.FullName)
        ' Slices export i's bytes out of the copy file using the offset and size in its table
        ' entry.
        Dim data = Function(i As Integer) bytes.Skip(CInt(copy.ObjectExports(i).SerializedData.Offset)).Take(CInt(copy.ObjectExports(i).SerializedData.Size)).ToArray()
        Assert.Equal({"Label=Much longer"}, Shown(copy, "Fx"))
        Assert.Equal({CByte(9), CByte(8), CByte(7), CByte(6)}, data(0).Skip(data(0).Length - 4))
        ' Thing comes after the grown Fx, yet its data is saved byte for byte.
        Assert.Equal({CByte(0), CByte(0), CByte(0), CByte(0), CByte(1), CByte(2), CByte(3), CByte(4)}, data(1))
    End Sub
End Class
