' Usage: TestPackageBuilder writes a small real UE3 package for the shipped game profile (Dishonored PC,
' 801/30, little-endian) through the library's own writers (FNameEntry.Create, FObjectImport.Create,
' FObjectExport.SetNull + Write, FCompressedChunkDefinition.Create, CompressedChunk.CreateDiskData); only the
' summary is written by hand, field by field in the order FPackageFileSummary reads it for the profile.
'   Dim b As New TestPackageBuilder()
'   Dim group = b.AddExport("Package", "Group1", {})                                  ' returns the export reference (1-based)
'   b.AddExport("Material", "Mat1", b.MaterialData({}, b.IntProp("Count", 3), b.NameProp("Kind", "Stone")), group)
'   b.AddExport("ObjectRedirector", "Thing", b.Props(b.ObjectProp("DestinationObject", group)))
'   b.AddExport("Texture2D", "Tex1", Function(offset) MakeTextureData(offset))      ' data that needs its own file offset
'   Dim file = b.Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), CompressionFlag.LZO)
' AddName/AddImport/AddClass return a name index / an import reference (-1 for the first import). Object data is
' raw bytes: Props() gives the net index, the tags and the closing None; IntProp/FloatProp/BoolProp/NameProp/
' ObjectProp/StrProp/ByteProp/StructProp/Tag build one tag each (names are added on the fly); MaterialData(textures,
' tags) is a whole Material (properties and material resource). A data function is called once with offset 0
' to size the object and once with its final offset (its size must not change).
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
    Public Function Props(ParamArray tags As Byte()()) As Byte()
        Return Bytes(Sub(w)
                         If Profile.Object.HasNetIndex Then w.WriteInt32(0)
                         For Each t In tags
                             w.WriteBytes(t)
                         Next
                         w.WriteBytes(NameRef(UPK.Utils.UConstants.None))
                     End Sub)
    End Function

    Public Function NameRef(value As String, Optional suffix As Integer = 0) As Byte()
        Dim index = AddName(value)
        Return Bytes(Sub(w)
                         w.WriteInt32(index)
                         w.WriteInt32(suffix)
                     End Sub)
    End Function

    ''' <summary>One property tag followed by its value; size is the value's length unless given.</summary>
    Public Function Tag(name As String, type As String, value As Byte(), Optional structName As String = Nothing, Optional size As Integer? = Nothing) As Byte()
        Return Bytes(Sub(w)
                         w.WriteBytes(NameRef(name))
                         w.WriteBytes(NameRef(type))
                         w.WriteInt32(If(size, value.Length))
                         w.WriteInt32(0)
                         If structName IsNot Nothing Then w.WriteBytes(NameRef(structName))
                         w.WriteBytes(value)
                     End Sub)
    End Function

    Public Function IntProp(name As String, value As Integer) As Byte()
        Return Tag(name, "IntProperty", BitConverter.GetBytes(value))
    End Function

    Public Function FloatProp(name As String, value As Single) As Byte()
        Return Tag(name, "FloatProperty", BitConverter.GetBytes(value))
    End Function

    Public Function BoolProp(name As String, value As Boolean) As Byte()
        Dim data = If(Profile.Object.FPropertyTag.IsBoolPropertyStoredAsByte, {CByte(If(value, 1, 0))}, BitConverter.GetBytes(If(value, 1, 0)))
        Return Tag(name, "BoolProperty", data, size:=0)
    End Function

    Public Function NameProp(name As String, value As String) As Byte()
        Return Tag(name, "NameProperty", NameRef(value))
    End Function

    Public Function ObjectProp(name As String, reference As Integer) As Byte()
        Return Tag(name, "ObjectProperty", BitConverter.GetBytes(reference))
    End Function

    Public Function StrProp(name As String, value As String) As Byte()
        Return Tag(name, "StrProperty", Bytes(Sub(w) FString.CreateASCIISTring(value).Write(w)))
    End Function

    ''' <summary>An enum byte in its 8-byte form (enum name, value name) as profiles from 633 read it.</summary>
    Public Function ByteProp(name As String, enumName As String, value As String) As Byte()
        Dim data = NameRef(enumName).Concat(NameRef(value)).ToArray()
        Return Tag(name, "ByteProperty", data, size:=8)
    End Function

    Public Function StructProp(name As String, structName As String, data As Byte()) As Byte()
        Return Tag(name, "StructProperty", data, structName)
    End Function

    ''' <summary>
    ''' A Material: the given tags and a Texture property per texture, then the material resource as MaterialAdapter
    ''' reads it for file versions 656 to 852 (no strings, the textures in the reference map and the referenced textures).
    ''' </summary>
    Public Function MaterialData(textures As Integer(), ParamArray tags As Byte()()) As Byte()
        If Profile.Id.FileVersion < 656 OrElse Profile.Id.FileVersion >= 853 Then Throw New NotSupportedException($"No material data for profile {Profile.Id}")
        Dim properties = Props(tags.Concat(textures.Select(Function(x) ObjectProp("Texture", x))).ToArray())
        Return properties.Concat(Bytes(Sub(w)
                                           w.WriteInt32(0)
                                           w.WriteInt32(textures.Length)
                                           For Each t In textures
                                               w.WriteInt32(t)
                                               w.WriteInt32(0)
                                           Next
                                           w.WriteInt32(0)
                                           w.WriteNullBytes(16)
                                           w.WriteInt32(0)
                                           w.WriteInt32(textures.Length)
                                           For Each t In textures
                                               w.WriteInt32(t)
                                           Next
                                           w.WriteNullBytes(24)
                                           w.WriteInt32(0)
                                           w.WriteInt32(0)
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
        Dim nameData = Bytes(Sub(w) _names.ForEach(Sub(n) FNameEntry.Create(Profile, n, False, Nothing).Write(w, Profile)))
        Dim importData = Bytes(Sub(w) _imports.ForEach(Sub(x) FObjectImport.Create(Profile, NameIndex(x.PackageName), NameIndex(x.ClassName), NameIndex(x.ObjectName), UObjectReference.Create(x.Owner), Nothing).Write(w, Profile)))
        Dim exportTableSize = ExportTable(New Long(sizes.Length - 1) {}, sizes).Length
        Dim dependsSize = 4 * _exports.Count
        Dim payloadSize = nameData.Length + importData.Length + exportTableSize + dependsSize + sizes.Sum()
        Dim chunkCount = If(compression = CompressionFlag.None, 0, CInt(Math.Ceiling(payloadSize / ChunkSize)))

        ' Uncompressed offsets count the chunk table as its count only; on disk the chunks follow the whole table.
        Dim l As New Layout With {.Compression = compression}
        l.NameOffset = Summary(l, 0).Length
        Dim diskSummarySize = Summary(l, chunkCount).Length
        l.ImportOffset = l.NameOffset + nameData.Length
        l.ExportOffset = l.ImportOffset + importData.Length
        l.DependsOffset = l.ExportOffset + exportTableSize
        l.HeaderSize = CInt(l.DependsOffset + dependsSize)
        Dim offsets(sizes.Length - 1) As Long
        Dim objectData As New List(Of Byte)
        For i = 0 To _exports.Count - 1
            offsets(i) = l.HeaderSize + objectData.Count
            Dim nameCount = _names.Count
            Dim data = _exports(i).Data(offsets(i))
            If data.Length <> sizes(i) OrElse _names.Count <> nameCount Then Throw New InvalidOperationException($"Object data of export {i} changed with its offset")
            objectData.AddRange(data)
        Next
        Dim payload = nameData.Concat(importData).Concat(ExportTable(offsets, sizes)).Concat(New Byte(dependsSize - 1) {}).Concat(objectData).ToArray()
        If compression = CompressionFlag.None Then Return Summary(l, 0).Concat(payload).ToArray()

        ' The stand-ins of LZX and Oodle cannot compress: such chunks keep raw blocks under the package's flag.
        Dim diskFlag = If(compression = CompressionFlag.LZX OrElse compression = CompressionFlag.Oodle, CompressionFlag.None, compression)
        Dim chunks As New List(Of Byte())
        Dim diskOffset As Long = diskSummarySize
        For i = 0 To chunkCount - 1
            Dim part = payload.Skip(i * ChunkSize).Take(ChunkSize).ToArray()
            Dim disk = CompressedChunk.CreateDiskData(part, Profile, diskFlag)
            l.Chunks.Add(FCompressedChunkDefinition.Create(l.NameOffset + i * ChunkSize, part.Length, diskOffset, disk.Length, Profile))
            diskOffset += disk.Length
            chunks.Add(disk)
        Next
        Return Summary(l, chunkCount).Concat(chunks.SelectMany(Function(x) x)).ToArray()
    End Function

    Private Class Layout
        Public NameOffset, ImportOffset, ExportOffset, DependsOffset As Long
        Public HeaderSize As Integer
        Public Compression As CompressionFlag
        Public Chunks As New List(Of FCompressedChunkDefinition)
    End Class

    Private Function ExportTable(offsets As Long(), sizes As Long()) As Byte()
        Return Bytes(Sub(w)
                         For i = 0 To _exports.Count - 1
                             Dim export As New FObjectExport()
                             export.SetNull(Profile)
                             export.ClassRef.Update(_exports(i).ClassRef)
                             export.Group.Update(_exports(i).Group)
                             export.ObjectName.NameIndex = _exports(i).ObjectName
                             export.SerializedData.Offset = offsets(i)
                             export.SerializedData.Size = sizes(i)
                             export.Write(w, Profile)
                         Next
                     End Sub)
    End Function

    ''' <summary>The summary in FPackageFileSummary.ReadData order for the profile, then the extra data.</summary>
    Private Function Summary(l As Layout, chunkCount As Integer) As Byte()
        Dim s = Profile.Summary
        If s.Midway.IsMidwayEngine OrElse s.Arrays.HasObfuscatedNameCountIfPackageFlag <> 0 OrElse Profile.FCompressedChunkDefinition.HasGroups Then
            Throw New NotSupportedException($"The test package builder does not write profile {Profile.Id}")
        End If
        If l.Compression <> CompressionFlag.None AndAlso Not s.HasCompressionFlagsAndChunks Then Throw New NotSupportedException($"Profile {Profile.Id} has no compressed chunks")
        Const packageFlags As Integer = &H8
        Return Bytes(Sub(w)
                         w.WriteUInt32(UPK.Utils.UConstants.LittleEndianPackageSignature)
                         w.WriteUInt16(Profile.Id.FileVersion)
                         w.WriteUInt16(Profile.Id.LicenseeVersion)
                         w.WriteNullBytes(s.Header.UnknownByteCount_AfterLicenseeVersion)
                         If s.Header.HasHeaderSize Then w.WriteInt32(l.HeaderSize)
                         w.WriteNullBytes(s.Header.UnknownByteCount_AfterHeaderSize)
                         If s.Header.HasPackageGroup Then FString.CreateASCIISTring(UPK.Utils.UConstants.None).Write(w)
                         w.WriteInt32(packageFlags)
                         If s.Header.HasUnknownInt32_AfterPackageFlags AndAlso (s.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (packageFlags And s.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0) Then w.WriteInt32(0)
                         WriteArray(w, _names.Count, l.NameOffset)
                         WriteArray(w, _exports.Count, l.ExportOffset)
                         w.WriteNullBytes(s.Arrays.UnknownByteCount_AfterExportArray)
                         WriteArray(w, _imports.Count, l.ImportOffset)
                         w.WriteNullBytes(s.Arrays.UnknownByteCount_AfterImportArray)
                         If s.HasDependsOffset Then w.WriteUInt32(l.DependsOffset)
                         If s.HasSerializedOffset Then
                             If s.HasSerializedOffset64 Then w.WriteInt64(l.HeaderSize) Else w.WriteUInt32(l.HeaderSize)
                         End If
                         w.WriteNullBytes(s.UnknownByteCount_AfterSerializedOffset)
                         If s.HasUnknownInt32_BeforeGuid Then w.WriteInt32(0)
                         If s.HasGuid Then w.WriteBytes(Guid.Parse("5b3f0e0a-1c2d-4e5f-8a9b-0c1d2e3f4a5b").ToByteArray())
                         If s.HasGenerations Then
                             w.WriteInt32(1)
                             If s.HasGenerationsGuid Then w.WriteNullBytes(16)
                             w.WriteInt32(_exports.Count)
                             w.WriteInt32(_names.Count)
                             w.WriteInt32(0)
                         End If
                         w.WriteNullBytes(s.UnknownByteCount_AfterGenerations)
                         If s.HasEngineVersion Then w.WriteInt32(8788)
                         If s.HasCookerVersion Then w.WriteInt32(0)
                         w.WriteNullBytes(s.UnknownByteCount_AfterCookerVersion)
                         If s.HasFStringDictionary_AfterCookerVersion Then w.WriteInt32(0)
                         w.WriteNullBytes(s.UnknownByteCount_AfterFStringDictionary)
                         If s.HasCompressionFlagsAndChunks Then
                             w.WriteInt32(CInt(l.Compression))
                             w.WriteInt32(chunkCount)
                             For i = 0 To chunkCount - 1
                                 If i < l.Chunks.Count Then l.Chunks(i).Write(w, Profile) Else w.WriteNullBytes(FCompressedChunkDefinition.Create(0, 0, 0, 0, Profile).GetCalculatedLocalDataSize(Profile))
                             Next
                         End If
                         w.WriteNullBytes(s.UnknownByteCount_AfterCompressionChunkDefinitions)
                         If s.HasPackageName Then FString.CreateASCIISTring("Package").Write(w)
                         If s.HasPSFTable Then w.WriteInt32(0)
                         If s.HasBulkDataTable Then w.WriteInt32(0)
                     End Sub)
    End Function

    Private Sub WriteArray(w As IUBinaryWriter, count As Integer, offset As Long)
        w.WriteInt32(count)
        If Profile.Summary.Arrays.HasOffsets64 Then w.WriteInt64(offset) Else w.WriteUInt32(offset)
    End Sub

    Private Shared Function NameIndex(index As Integer) As UNameIndex
        Return New UNameIndex With {.NameIndex = index}
    End Function

    Private Function Bytes(write As Action(Of IUBinaryWriter)) As Byte()
        Dim ms As New MemoryStream()
        Using w As New UUncompressedBinaryWriter(ms, DataRange.FromSize(0, 0), Profile.Id.Endianness)
            write(w)
        End Using
        Return ms.ToArray()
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
        Dim b As New TestPackageBuilder()
        Dim group = b.AddExport("Package", "Group1", {})
        b.AddExport("Material", "Mat1", b.MaterialData({}, b.IntProp("Count", 3), b.FloatProp("Scale", 1.5F), b.NameProp("Kind", "Stone")), group)
        b.AddExport("ObjectRedirector", "Thing", New Byte() {0, 0, 0, 0, 1, 2, 3, 4})
        Return b
    End Function
End Module
