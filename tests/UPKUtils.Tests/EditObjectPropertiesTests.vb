Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

''' <summary>
''' Job "edit object properties" (Objects.Properties.MainViewModel, PropertyFactory): each value editor's OnSave
''' is the FObject*PropertyAdapter Update* call below; the package editor saves them into the copy.
''' </summary>
Public Class EditObjectPropertiesTests
    Private ReadOnly _calls As ExplorerCalls = ExplorerCalls.Started()

    Friend Shared Function Floats(ParamArray values As Single()) As Byte()
        Return values.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray()
    End Function

    Friend Shared Function Integers(ParamArray values As Integer()) As Byte()
        Return values.SelectMany(Function(x) BitConverter.GetBytes(x)).ToArray()
    End Function

    ''' <summary>A group "Group1" holding a material instance "Mat" with one property of each editable kind, and "Thing".</summary>
    Friend Shared Function PropertyPackage() As TestPackageBuilder
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Group1", {})
        Dim item = Function(weight As Integer) builder.Properties(builder.IntProperty("Weight", weight)).Skip(4).ToArray()
        builder.AddExport("MaterialInstanceConstant", "Mat", builder.Properties(
            builder.IntProperty("Count", 3), builder.FloatProperty("Scale", 1.5F), builder.BoolProperty("bLit", False), builder.ByteProperty("Blend", "EBlendMode", "BLEND_Opaque"),
            builder.StringProperty("Label", "Short"), builder.NameProperty("Kind", "Stone"), builder.ObjectProperty("Diffuse", group),
            builder.StructProperty("Offset", "Vector", Floats(1, 2, 3)), builder.StructProperty("Turn", "Rotator", Integers(0, 0, 0)),
            builder.StructProperty("Tint", "Color", {1, 2, 3, 4}), builder.StructProperty("Bounds", "Box", Floats(0, 0, 0, 1, 1, 1).Concat({CByte(1)}).ToArray()),
            builder.Tag("Layers", "ArrayProperty", Integers(2).Concat(item(5)).Concat(item(6)).ToArray()),
            builder.Tag("Priority", "ByteProperty", builder.NameReference("None").Concat({CByte(2)}).ToArray(), size:=1)), group)
        builder.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Return builder
    End Function

    Private Shared Function Shown(package As IPackageAdapter, name As String) As String()
        Return package.GetObject(package.ObjectExports.First(Function(x) x.ObjectName.ToString() = name)).ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub EditEachPropertyKindSavesIntoCopy()
        Dim editor = New PackageEditor(OpenPackageTests.OpenFile(_calls, PropertyPackage().Write(Path.Combine(TestPackages.NewFolder(), "Props.upk"))))
        ' The name pickers choose from the names table, so the new names are added there first.
        Dim granite = editor.AddName("Granite", False).Index
        Dim masked = editor.AddName("BLEND_Masked", False).Index
        Dim material = editor.Open("Mat")

        material.Edit(Sub() material.Property(Of FObjectIntPropertyAdapter)("Count").UpdateIntValue(-7))
        material.Edit(Sub() material.Property(Of FObjectFloatPropertyAdapter)("Scale").UpdateFloatValue(0.25F))
        material.Edit(Sub() material.Property(Of FObjectBoolAsBytePropertyAdapter)("bLit").UpdateValue(1))
        material.Edit(Sub() material.Property(Of FObjectByteAsEnumPropertyAdapter8)("Blend").Value.Update(New UNameIndex With {.NameIndex = masked}))
        material.Edit(Sub() material.Property(Of FObjectByteAsEnumPropertyAdapter1)("Priority").UpdateByteValue(9))
        Dim label = material.Property(Of FObjectStrPropertyAdapter)("Label")
        material.Edit(Sub() label.UpdateStringValue("A much longer label", False), label.GetStringDataSize("A much longer label", label.Format) - label.GetStringDataSize("Short", label.Format))
        material.Edit(Sub() material.Property(Of FObjectNamePropertyAdapter)("Kind").Value.Update(New UNameIndex With {.NameIndex = granite, .Suffix = 3}))
        material.Edit(Sub() material.Property(Of FObjectReferencePropertyAdapter)("Diffuse").Value.Update(3))
        material.Edit(Sub() material.Property(Of FObjectPropertyAdapter(Of FVector))("Offset").Value.Update(4, 5, 6))
        material.Edit(Sub() material.Property(Of FObjectPropertyAdapter(Of FRotator))("Turn").Value.Update(90, 180, -90))
        material.Edit(Sub() material.Property(Of FObjectPropertyAdapter(Of FColor))("Tint").Value.Update(10, 20, 30, 255))
        Dim bounds = material.Property(Of FObjectPropertyAdapter(Of FBox))("Bounds").Value
        material.Edit(Sub()
                          bounds.Max.Update(2, 2, 2)
                          bounds.Update(0)
                      End Sub)
        Dim layer = material.Property(Of FObjectObjectArrayPropertyAdapter)("Layers").Items(1)
        material.Edit(Sub() layer.Properties.Values.OfType(Of FObjectIntPropertyAdapter)().Single().UpdateIntValue(60))

        Dim copy = OpenPackageTests.OpenFile(_calls, editor.SaveCopy())

        Assert.Equal({"Count=-7", "Scale=0.25", "bLit=1", "Blend=BLEND_Masked", "Label=A much longer label", "Kind=Granite_2",
                      "Diffuse=Exports[2]: Thing (ObjectRedirector)", "Offset=X:4, Y:5 Z:6", "Turn=Pitch:90°, Yaw:180°, Roll:-90°", "Tint=#FF1E140A",
                      "Bounds=Min X:0, Y:0 Z:0, Max X:2, Y:2 Z:2, IsValid 0", "Layers=", "Priority=9"}, Shown(copy, "Mat"))
        Dim layers = copy.GetObject(copy.ObjectExports(1)).ObjectProperties.OfType(Of FObjectObjectArrayPropertyAdapter)().Single()
        Assert.Equal({5, 60}, layers.Items.Select(Function(x) x.Properties.Values.OfType(Of FObjectIntPropertyAdapter)().Single().Value))
    End Sub
    ''' <summary>An object of a class without its own adapter keeps the data after its properties when one grows.</summary>
    <Fact>
    Public Sub GrownPropertyKeepsTheDataAfterIt()
        Dim builder As New TestPackageBuilder()
        builder.AddExport("Emitter", "Fx", builder.Properties(builder.StringProperty("Label", "Short")).Concat({CByte(9), CByte(8), CByte(7), CByte(6)}).ToArray())
        builder.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Dim editor = New PackageEditor(OpenPackageTests.OpenFile(_calls, builder.Write(Path.Combine(TestPackages.NewFolder(), "Fx.upk"))))
        Dim emitter = editor.Open("Fx")
        Dim label = emitter.Property(Of FObjectStrPropertyAdapter)("Label")
        emitter.Edit(Sub() label.UpdateStringValue("Much longer", False), 6)

        Dim copyFile = editor.SaveCopy()
        Dim copy = OpenPackageTests.OpenFile(_calls, copyFile)

        Dim bytes = File.ReadAllBytes(copyFile.FullName)
        Dim data = Function(i As Integer) bytes.Skip(CInt(copy.ObjectExports(i).SerializedData.Offset)).Take(CInt(copy.ObjectExports(i).SerializedData.Size)).ToArray()
        Assert.Equal({"Label=Much longer"}, Shown(copy, "Fx"))
        Assert.Equal({CByte(9), CByte(8), CByte(7), CByte(6)}, data(0).Skip(data(0).Length - 4))
        Assert.Equal({CByte(0), CByte(0), CByte(0), CByte(0), CByte(1), CByte(2), CByte(3), CByte(4)}, data(1))
    End Sub
End Class
