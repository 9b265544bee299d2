' Usage: TestPackageBuilder writes a small real UE3 package for the shipped game profile (Dishonored PC,
' 801/30, little-endian) through the library's own writers (FNameEntry.Create, FObjectImport.Create,
' FObjectExport.SetNull + Write, FCompressedChunkDefinition.Create, CompressedChunk.CreateDiskData); only the
' summary is written by hand, field by field in the order FPackageFileSummary reads it for the profile.
'   Dim builder As New TestPackageBuilder()
'   Dim group = builder.AddExport("Package", "Group1", {})                            ' returns the export reference (1-based)
'   builder.AddExport("Material", "Mat1", builder.MaterialData({}, builder.IntProperty("Count", 3), builder.NameProperty("Kind", "Stone")), group)
'   builder.AddExport("ObjectRedirector", "Thing", builder.Properties(builder.ObjectProperty("DestinationObject", group)))
'   builder.AddExport("Texture2D", "Tex1", Function(offset) MakeTextureData(offset)) ' data that needs its own file offset
'   Dim file = builder.Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), CompressionFlag.LZO)
' AddName/AddImport/AddClass return a name index / an import reference (-1 for the first import). Object data is
' raw bytes: Properties() gives the net index, the tags and the closing None; IntProperty/FloatProperty/
' BoolProperty/NameProperty/ObjectProperty/StringProperty/ByteProperty/StructProperty/Tag build one tag each (names
' are added on the fly); MaterialData(textures, tags) is a whole Material (properties and material resource). A data
' function is called once with offset 0 to size the object and once with its final offset (its size must not change).
' Write(path, flag) compresses everything after the summary in 1 MiB chunks (ZLIB, LZO, LZ4; LZX and Oodle
' chunks hold raw blocks, since their stand-ins cannot compress, so reading them fails in the codec).
' TestPackages.Sample() is the standard small package (a group, a material with three properties, a plain object).
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Packages

Public Class TestPackageBuilder
    Public Const ChunkSize As Integer = &H100000

    Private Class ImportEntry
        Public PackageName, ClassName, ObjectName As Integer
        Public Owner As Integer
    End Class

    Private Class ExportEntry
        Public ClassRef, Group, ObjectName As Integer
        Public Data As Func(Of Long, Byte())
    End Class

    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _imports As New List(Of ImportEntry)
    Private ReadOnly _exports As New List(Of ExportEntry)

    Public ReadOnly Property Profile As IPackageProfile

    Public Sub New(Optional fileVersion As UShort = 801, Optional licenseeVersion As UShort = 30)
        Profile = New PackageProfile(fileVersion, licenseeVersion, Platforms.PC, CompressionFlag.LZX)
        AddName(UPK.Utils.UConstants.None)
    End Sub

    Public ReadOnly Property Names As IReadOnlyList(Of String)
        Get
            Return _names
        End Get
    End Property

    Public Function AddName(value As String) As Integer
        Dim index = _names.IndexOf(value)
        If index >= 0 Then Return index
        _names.Add(value)
        Return _names.Count - 1
    End Function

    ''' <summary>Returns the import's object reference (-1 for the first import); an identical import is reused.</summary>
    Public Function AddImport(packageName As String, className As String, objectName As String, Optional owner As Integer = 0) As Integer
        Dim entry As New ImportEntry With {.PackageName = AddName(packageName), .ClassName = AddName(className), .ObjectName = AddName(objectName), .Owner = owner}
        Dim index = _imports.FindIndex(Function(x) x.PackageName = entry.PackageName AndAlso x.ClassName = entry.ClassName AndAlso x.ObjectName = entry.ObjectName AndAlso x.Owner = entry.Owner)
        If index < 0 Then
            _imports.Add(entry)
            index = _imports.Count - 1
        End If
        Return -(index + 1)
    End Function

    ''' <summary>The import of a class (Core.Class className, owned by the package classPackage).</summary>
    Public Function AddClass(className As String, Optional classPackage As String = "Engine") As Integer
        Return AddImport("Core", "Class", className, AddImport("Core", "Package", classPackage))
    End Function

    ''' <summary>Returns the export's object reference (1 for the first export). group is an export reference or 0.</summary>
    Public Function AddExport(className As String, objectName As String, data As Byte(), Optional group As Integer = 0) As Integer
        Return AddExport(className, objectName, Function(offset) data, group)
    End Function

    Public Function AddExport(className As String, objectName As String, data As Func(Of Long, Byte()), Optional group As Integer = 0) As Integer
        Dim classRef = AddClass(className, If(className = "Package", "Core", "Engine"))
        _exports.Add(New ExportEntry With {.ClassRef = classRef, .Group = group, .ObjectName = AddName(objectName), .Data = data})
        Return _exports.Count
    End Function

#Region "Object data"
    ''' <summary>Object data of a class read through tagged properties: net index, tags, None.</summary>
    Public Function Properties(ParamArray tags As Byte()()) As Byte()
        Return Bytes(Sub(writer)
                         If Profile.Object.HasNetIndex Then writer.WriteInt32(0)
                         For Each tagData In tags
                             writer.WriteBytes(tagData)
                         Next
                         writer.WriteBytes(NameReference(UPK.Utils.UConstants.None))
                     End Sub)
    End Function

    Public Function NameReference(value As String, Optional suffix As Integer = 0) As Byte()
        Dim index = AddName(value)
        Return Bytes(Sub(writer)
                         writer.WriteInt32(index)
                         writer.WriteInt32(suffix)
                     End Sub)
    End Function

    ''' <summary>One property tag followed by its value; size is the value's length unless given.</summary>
    Public Function Tag(name As String, type As String, value As Byte(), Optional structName As String = Nothing, Optional size As Integer? = Nothing) As Byte()
        Return Bytes(Sub(writer)
                         writer.WriteBytes(NameReference(name))
                         writer.WriteBytes(NameReference(type))
                         writer.WriteInt32(If(size, value.Length))
                         writer.WriteInt32(0)
                         If structName IsNot Nothing Then writer.WriteBytes(NameReference(structName))
                         writer.WriteBytes(value)
                     End Sub)
    End Function

    Public Function IntProperty(name As String, value As Integer) As Byte()
        Return Tag(name, "IntProperty", BitConverter.GetBytes(value))
    End Function

    Public Function FloatProperty(name As String, value As Single) As Byte()
        Return Tag(name, "FloatProperty", BitConverter.GetBytes(value))
    End Function

    Public Function BoolProperty(name As String, value As Boolean) As Byte()
        Dim data = If(Profile.Object.FPropertyTag.IsBoolPropertyStoredAsByte, {CByte(If(value, 1, 0))}, BitConverter.GetBytes(If(value, 1, 0)))
        Return Tag(name, "BoolProperty", data, size:=0)
    End Function

    Public Function NameProperty(name As String, value As String) As Byte()
        Return Tag(name, "NameProperty", NameReference(value))
    End Function

    Public Function ObjectProperty(name As String, reference As Integer) As Byte()
        Return Tag(name, "ObjectProperty", BitConverter.GetBytes(reference))
    End Function

    Public Function StringProperty(name As String, value As String) As Byte()
        Return Tag(name, "StrProperty", Bytes(Sub(writer) FString.CreateASCIISTring(value).Write(writer)))
    End Function

    ''' <summary>An enum byte in its 8-byte form (enum name, value name) as profiles from 633 read it.</summary>
    Public Function ByteProperty(name As String, enumName As String, value As String) As Byte()
        Dim data = NameReference(enumName).Concat(NameReference(value)).ToArray()
        Return Tag(name, "ByteProperty", data, size:=8)
    End Function

    Public Function StructProperty(name As String, structName As String, data As Byte()) As Byte()
        Return Tag(name, "StructProperty", data, structName)
    End Function

    ''' <summary>
    ''' A Material: the given tags and a Texture property per texture, then the material resource as MaterialAdapter
    ''' reads it for file versions 656 to 852 (no strings, the textures in the reference map and the referenced textures).
    ''' </summary>
    Public Function MaterialData(textures As Integer(), ParamArray tags As Byte()()) As Byte()
        If Profile.Id.FileVersion < 656 OrElse Profile.Id.FileVersion >= 853 Then Throw New NotSupportedException($"No material data for profile {Profile.Id}")
        Dim propertyData = Properties(tags.Concat(textures.Select(Function(x) ObjectProperty("Texture", x))).ToArray())
        Return propertyData.Concat(Bytes(Sub(writer)
                                             writer.WriteInt32(0)
                                             writer.WriteInt32(textures.Length)
                                             For Each texture In textures
                                                 writer.WriteInt32(texture)
                                                 writer.WriteInt32(0)
                                             Next
                                             writer.WriteInt32(0)
                                             writer.WriteNullBytes(16)
                                             writer.WriteInt32(0)
                                             writer.WriteInt32(textures.Length)
                                             For Each texture In textures
                                                 writer.WriteInt32(texture)
                                             Next
                                             writer.WriteNullBytes(24)
                                             writer.WriteInt32(0)
                                             writer.WriteInt32(0)
                                         End Sub)).ToArray()
    End Function
#End Region

#Region "Writing"
    Public Function Write(fileName As String, Optional compression As CompressionFlag = CompressionFlag.None) As FileInfo
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllBytes(fileName, Build(compression))
        Return New FileInfo(fileName)
    End Function

    Public Function Build(Optional compression As CompressionFlag = CompressionFlag.None) As Byte()
        ' Sizing the object data first also adds the names its tags use.
        Dim sizes = _exports.Select(Function(x) CLng(x.Data(0).Length)).ToArray()
        Dim nameData = Bytes(Sub(writer) _names.ForEach(Sub(name) FNameEntry.Create(Profile, name, False, Nothing).Write(writer, Profile)))
        Dim importData = Bytes(Sub(writer) _imports.ForEach(Sub(x) FObjectImport.Create(Profile, NameIndex(x.PackageName), NameIndex(x.ClassName), NameIndex(x.ObjectName), UObjectReference.Create(x.Owner), Nothing).Write(writer, Profile)))
        Dim exportTableSize = ExportTable(New Long(sizes.Length - 1) {}, sizes).Length
        Dim dependsSize = 4 * _exports.Count
        Dim payloadSize = nameData.Length + importData.Length + exportTableSize + dependsSize + sizes.Sum()
        Dim chunkCount = If(compression = CompressionFlag.None, 0, CInt(Math.Ceiling(payloadSize / ChunkSize)))

        ' Uncompressed offsets count the chunk table as its count only; on disk the chunks follow the whole table.
        Dim layout As New Layout With {.Compression = compression}
        layout.NameOffset = Summary(layout, 0).Length
        Dim diskSummarySize = Summary(layout, chunkCount).Length
        layout.ImportOffset = layout.NameOffset + nameData.Length
        layout.ExportOffset = layout.ImportOffset + importData.Length
        layout.DependsOffset = layout.ExportOffset + exportTableSize
        layout.HeaderSize = CInt(layout.DependsOffset + dependsSize)
        Dim offsets(sizes.Length - 1) As Long
        Dim objectData As New List(Of Byte)
        For i = 0 To _exports.Count - 1
            offsets(i) = layout.HeaderSize + objectData.Count
            Dim nameCount = _names.Count
            Dim data = _exports(i).Data(offsets(i))
            If data.Length <> sizes(i) OrElse _names.Count <> nameCount Then Throw New InvalidOperationException($"Object data of export {i} changed with its offset")
            objectData.AddRange(data)
        Next
        Dim payload = nameData.Concat(importData).Concat(ExportTable(offsets, sizes)).Concat(New Byte(dependsSize - 1) {}).Concat(objectData).ToArray()
        If compression = CompressionFlag.None Then Return Summary(layout, 0).Concat(payload).ToArray()

        ' The stand-ins of LZX and Oodle cannot compress: such chunks keep raw blocks under the package's flag.
        Dim diskFlag = If(compression = CompressionFlag.LZX OrElse compression = CompressionFlag.Oodle, CompressionFlag.None, compression)
        Dim chunks As New List(Of Byte())
        Dim diskOffset As Long = diskSummarySize
        For i = 0 To chunkCount - 1
            Dim part = payload.Skip(i * ChunkSize).Take(ChunkSize).ToArray()
            Dim disk = CompressedChunk.CreateDiskData(part, Profile, diskFlag)
            layout.Chunks.Add(FCompressedChunkDefinition.Create(layout.NameOffset + i * ChunkSize, part.Length, diskOffset, disk.Length, Profile))
            diskOffset += disk.Length
            chunks.Add(disk)
        Next
        Return Summary(layout, chunkCount).Concat(chunks.SelectMany(Function(x) x)).ToArray()
    End Function

    Private Class Layout
        Public NameOffset, ImportOffset, ExportOffset, DependsOffset As Long
        Public HeaderSize As Integer
        Public Compression As CompressionFlag
        Public Chunks As New List(Of FCompressedChunkDefinition)
    End Class

    Private Function ExportTable(offsets As Long(), sizes As Long()) As Byte()
        Return Bytes(Sub(writer)
                         For i = 0 To _exports.Count - 1
                             Dim export As New FObjectExport()
                             export.SetNull(Profile)
                             export.ClassRef.Update(_exports(i).ClassRef)
                             export.Group.Update(_exports(i).Group)
                             export.ObjectName.NameIndex = _exports(i).ObjectName
                             export.SerializedData.Offset = offsets(i)
                             export.SerializedData.Size = sizes(i)
                             export.Write(writer, Profile)
                         Next
                     End Sub)
    End Function

    ''' <summary>The summary in FPackageFileSummary.ReadData order for the profile, then the extra data.</summary>
    Private Function Summary(layout As Layout, chunkCount As Integer) As Byte()
        Dim summaryProfile = Profile.Summary
        If summaryProfile.Midway.IsMidwayEngine OrElse summaryProfile.Arrays.HasObfuscatedNameCountIfPackageFlag <> 0 OrElse Profile.FCompressedChunkDefinition.HasGroups Then
            Throw New NotSupportedException($"The test package builder does not write profile {Profile.Id}")
        End If
        If layout.Compression <> CompressionFlag.None AndAlso Not summaryProfile.HasCompressionFlagsAndChunks Then Throw New NotSupportedException($"Profile {Profile.Id} has no compressed chunks")
        Const packageFlags As Integer = &H8
        Return Bytes(Sub(writer)
                         writer.WriteUInt32(UPK.Utils.UConstants.LittleEndianPackageSignature)
                         writer.WriteUInt16(Profile.Id.FileVersion)
                         writer.WriteUInt16(Profile.Id.LicenseeVersion)
                         writer.WriteNullBytes(summaryProfile.Header.UnknownByteCount_AfterLicenseeVersion)
                         If summaryProfile.Header.HasHeaderSize Then writer.WriteInt32(layout.HeaderSize)
                         writer.WriteNullBytes(summaryProfile.Header.UnknownByteCount_AfterHeaderSize)
                         If summaryProfile.Header.HasPackageGroup Then FString.CreateASCIISTring(UPK.Utils.UConstants.None).Write(writer)
                         writer.WriteInt32(packageFlags)
                         If summaryProfile.Header.HasUnknownInt32_AfterPackageFlags AndAlso (summaryProfile.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (packageFlags And summaryProfile.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0) Then writer.WriteInt32(0)
                         WriteArray(writer, _names.Count, layout.NameOffset)
                         WriteArray(writer, _exports.Count, layout.ExportOffset)
                         writer.WriteNullBytes(summaryProfile.Arrays.UnknownByteCount_AfterExportArray)
                         WriteArray(writer, _imports.Count, layout.ImportOffset)
                         writer.WriteNullBytes(summaryProfile.Arrays.UnknownByteCount_AfterImportArray)
                         If summaryProfile.HasDependsOffset Then writer.WriteUInt32(layout.DependsOffset)
                         If summaryProfile.HasSerializedOffset Then
                             If summaryProfile.HasSerializedOffset64 Then writer.WriteInt64(layout.HeaderSize) Else writer.WriteUInt32(layout.HeaderSize)
                         End If
                         writer.WriteNullBytes(summaryProfile.UnknownByteCount_AfterSerializedOffset)
                         If summaryProfile.HasUnknownInt32_BeforeGuid Then writer.WriteInt32(0)
                         If summaryProfile.HasGuid Then writer.WriteBytes(Guid.Parse("5b3f0e0a-1c2d-4e5f-8a9b-0c1d2e3f4a5b").ToByteArray())
                         If summaryProfile.HasGenerations Then
                             writer.WriteInt32(1)
                             If summaryProfile.HasGenerationsGuid Then writer.WriteNullBytes(16)
                             writer.WriteInt32(_exports.Count)
                             writer.WriteInt32(_names.Count)
                             writer.WriteInt32(0)
                         End If
                         writer.WriteNullBytes(summaryProfile.UnknownByteCount_AfterGenerations)
                         If summaryProfile.HasEngineVersion Then writer.WriteInt32(8788)
                         If summaryProfile.HasCookerVersion Then writer.WriteInt32(0)
                         writer.WriteNullBytes(summaryProfile.UnknownByteCount_AfterCookerVersion)
                         If summaryProfile.HasFStringDictionary_AfterCookerVersion Then writer.WriteInt32(0)
                         writer.WriteNullBytes(summaryProfile.UnknownByteCount_AfterFStringDictionary)
                         If summaryProfile.HasCompressionFlagsAndChunks Then
                             writer.WriteInt32(CInt(layout.Compression))
                             writer.WriteInt32(chunkCount)
                             For i = 0 To chunkCount - 1
                                 If i < layout.Chunks.Count Then layout.Chunks(i).Write(writer, Profile) Else writer.WriteNullBytes(FCompressedChunkDefinition.Create(0, 0, 0, 0, Profile).GetCalculatedLocalDataSize(Profile))
                             Next
                         End If
                         writer.WriteNullBytes(summaryProfile.UnknownByteCount_AfterCompressionChunkDefinitions)
                         If summaryProfile.HasPackageName Then FString.CreateASCIISTring("Package").Write(writer)
                         If summaryProfile.HasPSFTable Then writer.WriteInt32(0)
                         If summaryProfile.HasBulkDataTable Then writer.WriteInt32(0)
                     End Sub)
    End Function

    Private Sub WriteArray(writer As IUBinaryWriter, count As Integer, offset As Long)
        writer.WriteInt32(count)
        If Profile.Summary.Arrays.HasOffsets64 Then writer.WriteInt64(offset) Else writer.WriteUInt32(offset)
    End Sub

    Private Shared Function NameIndex(index As Integer) As UNameIndex
        Return New UNameIndex With {.NameIndex = index}
    End Function

    Private Function Bytes(write As Action(Of IUBinaryWriter)) As Byte()
        Dim stream As New MemoryStream()
        Using writer As New UUncompressedBinaryWriter(stream, DataRange.FromSize(0, 0), Profile.Id.Endianness)
            write(writer)
        End Using
        Return stream.ToArray()
    End Function
#End Region
End Class

''' <summary>Shared helpers of the package tests.</summary>
Public Module TestPackages
    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "upk_tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A group "Group1" holding a material "Mat1" with three properties, and a plain object "Thing".</summary>
    Public Function Sample() As TestPackageBuilder
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Group1", {})
        builder.AddExport("Material", "Mat1", builder.MaterialData({}, builder.IntProperty("Count", 3), builder.FloatProperty("Scale", 1.5F), builder.NameProperty("Kind", "Stone")), group)
        builder.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Return builder
    End Function
End Module
