' Models one export-table entry of a package. ReadData and WriteData walk the same field sequence,
' and the package profile decides which optional fields exist, how wide they are, and where the
' parent class and GUID sit. GetCalculatedLocalDataSize adds up that same sequence without
' touching a stream. While reading or writing, the stream positions of the object name and of the
' serialized-data record are saved, so that Shift, UpdateAndSaveName and UpdateAndSaveOffset can
' later patch those two fields in place. ClearPositions forgets the positions, after which
' in-place patching is skipped, and Clone and SetNull build a renamed copy or an emptied entry
' from the same fields.
Imports System.IO
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
    Public Class FObjectExport
        Inherits FileDataBase

        Public Sub New()
        End Sub
        
        ''' <summary>
        ''' The references and the object name are created up front so ReadData can fill them in
        ''' place. SetNull and GetCalculatedLocalDataSize call into them without checking for
        ''' Nothing.
        ''' </summary>
        Private _classIndex As New UObjectReference()
        Private _parentClassIndex As New UObjectReference()
        Private _packageIndex As New UObjectReference()
        Private _objectName As New UNameIndex()
        ''' <summary>
        ''' Size-then-offset record that locates this export's serialized object data in the
        ''' package. Depending on the profile, ReadData and WriteData may switch it to 64-bit
        ''' offsets or turn off the offset for a zero size.
        ''' </summary>
        Private _serializedData As New UDataBlockRange(UDataBlockFormat.SizeOffset)
        
        #Region "Export"
        Private _archTypeReference As Integer
        Private _unknownBytes_AfterArchetypeReference As Byte()
        ''' <summary>
        ''' Each profile uses only one of these two fields: the 64-bit one when HasObjectFlags64 is
        ''' set, otherwise the 32-bit one.
        ''' </summary>
        Private _objectFlags32 As UInteger
        Private _objectFlags64 As ULong
        Private _unknownBytes_AfterSerialOffset As Byte()
        Private _componentMap As TArray(Of FComponent)
        ''' <summary>
        ''' Bit &amp;H01 sets ForcedExport. When the profile allows it, bit &amp;H08 decides whether
        ''' the trailing extra Int32 is present.
        ''' </summary>
        Private _exportFlags As UInteger
        ''' <summary>
        ''' The second flag field is stored as either a UInt32 or a single byte, depending on the
        ''' profile. Its value gates all extra data (see GetHasExtraData).
        ''' </summary>
        Private _exportFlags2Int As UInteger
        Private _exportFlags2Byte As Byte
        ''' <summary>
        ''' Kept apart from _netObjects; WriteData uses this count, not the list length, as its loop
        ''' bound.
        ''' </summary>
        Private _netObjectCount As Integer
        #End Region
        
        #Region "Extra Data"
        Private _netObjects As List(Of Integer)
        ''' <summary>
        ''' Depending on HasGuidAfterFlags, the GUID sits either right after the object flags or
        ''' inside the extra data. It stays Nothing for profiles without one.
        ''' </summary>
        Private _guid As FGuid
        
        Private _unknownBytes_AfterGuid As Byte()
        Private _unknownInt32_AfterGuid As Integer
        Private _mainPackageName As UNameIndex
        #End Region
        
        Private _forcedExport as Boolean
        ''' <summary>
        ''' Stream position where the serialized-data record was last read or written. A value of 0
        ''' means no known position, and the in-place update methods then skip the disk write.
        ''' </summary>
        Private _serializedDataPosition As Long
        ''' <summary>
        ''' Stream position of the object name, used the same way by UpdateAndSaveName, where 0
        ''' again means unknown.
        ''' </summary>
        Private _objectNamePosition As Long
        
        Public ReadOnly Property ClassRef As UObjectReference
            Get
                Return _classIndex
            End Get
        End Property
        
        Public ReadOnly Property ParentClass As UObjectReference
            Get
                Return _parentClassIndex
            End Get
        End Property
        
        Public ReadOnly Property Group As UObjectReference
            Get
                Return _packageIndex
            End Get
        End Property
        
        Public ReadOnly Property ObjectName As UNameIndex
            Get
                Return _objectName
            End Get
        End Property
        
        Public ReadOnly Property SerializedData As UDataBlockRange
            Get
                Return _serializedData
            End Get
        End Property
        
        Public ReadOnly Property ForcedExport As Boolean
            Get
                Return _forcedExport
            End Get
        End Property

        ''' <summary>
        ''' The main package name is reported only for profiles that serialize it, because otherwise
        ''' ReadData never creates it.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim indices As New List(Of UNameIndex)()
            indices.Add(_objectName)

            If profile.FObjectExport.HasMainPackageName Then
                indices.Add(_mainPackageName)
            End If

            Return indices
        End Function

        ''' <summary>
        ''' Returns the class, parent class and package references for every profile. The archetype
        ''' reference is kept as a plain Int32 and is not part of this list.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return New List(Of UObjectReference)() From {
                _classIndex,
                _parentClassIndex,
                _packageIndex
            }
        End Function
        
        ''' <summary>
        ''' Keeps the saved positions valid after bytes are inserted or removed earlier in the
        ''' stream, and only positions strictly past minOffset move. For example, with increment 16
        ''' and minOffset 150, a position of 200 becomes 216, while a position of exactly 150 stays
        ''' where it is.
        ''' </summary>
        Public Sub Shift(ByVal increment As Long, minOffset As Long)
            If _serializedDataPosition > minOffset Then
                _serializedDataPosition += increment
            End If

            If _objectNamePosition > minOffset Then
                _objectNamePosition += increment
            End If
        End Sub

        Public Sub UpdateAndSaveName(ByVal package As IPackageAdapter, ByVal objectName As UNameIndex)
            ' With no saved position the method returns before the assignment below, so the
            ' in-memory name is left unchanged as well.
            If _objectNamePosition = 0 Then
                Return
            End If

            ' Writes over the old name bytes at the saved position instead of appending.
            Using writer As IUBinaryWriter = package.CreateWriter(_objectNamePosition)
                _objectName = objectName
                _objectName.Write(writer, package.Profile)
            End Using
        End Sub
        
        Public Sub UpdateAndSaveOffset(ByVal package As IPackageAdapter, ByVal increment As Long, minOffset As Long?)
            ' Exports whose data starts at or before minOffset are left alone, and with no
            ' minOffset every export is shifted. For example, with minOffset 4096, an offset of
            ' 4000 returns here while an offset of 5000 is shifted.
            If minOffset.HasValue AndAlso _serializedData.Offset <= minOffset.Value Then
                Return
            End If

            ' The in-memory offsets move even when no position is saved, so a later full WriteData
            ' still writes the shifted values.
            _serializedData.ShiftLocalOffsets(increment, package.Profile)

            If _serializedDataPosition = 0 Then
                Return
            End If

            ' Rewrites only the size/offset record at its saved position.
            Using writer As IUBinaryWriter = package.CreateWriter(_serializedDataPosition)
                _serializedData.Write(writer, package.Profile)
            End Using
        End Sub

        ''' <summary>
        ''' Writes just the serialized-data record at the writer's current position, not the whole
        ''' entry, and leaves _serializedDataPosition unchanged.
        ''' </summary>
        Public Sub WriteSerializedData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.FObjectExport.IsSupported Then
                Throw New NotSupportedException(profile.FObjectExport.UnsupportedProfileMessage)
            End If

            _serializedData.Write(writer, profile)
        End Sub

        ''' <summary>
        ''' Builds a copy of this export for the given package. The name gets a fresh suffix and the
        ''' serialized-data offsets are moved past the end of the package's uncompressed data. The
        ''' copy has no saved positions.
        ''' </summary>
        Public Function Clone(ByVal package As IPackageAdapter) As FObjectExport
            Dim clonedExport As New FObjectExport()

            clonedExport._classIndex = _classIndex?.Clone()
            clonedExport._parentClassIndex = _parentClassIndex?.Clone()
            clonedExport._packageIndex = _packageIndex?.Clone()
            
            ' Finds the package's exports that share this name and takes their highest suffix. For
            ' example, suffixes 0, 2 and 5 give 5, so the clone gets 6 and its name stays
            ' distinct.
            Dim sourceExports = package.ObjectExports.Where(Function(x) x.ObjectName.NameIndex.NameIndex = _objectName.NameIndex).ToArray()
            Dim newSuffixIndex = sourceExports.Max(Function(x) x.ObjectName.NameIndex.Suffix)
            
            clonedExport._objectName = New UNameIndex With {
                .NameIndex = _objectName.NameIndex,
                .Suffix = newSuffixIndex + 1
            }
            
            clonedExport._serializedData = _serializedData?.Clone()
            ' The increment is end + 1 - offset, so the offset lands just past the uncompressed
            ' data. For example, an offset of 1200 with an end of 9999 gives an increment of 8800
            ' and a new offset of 10000.
            clonedExport._serializedData.ShiftLocalOffsets(package.PackageStorage.UncompressedDataEndOffset + 1 - _serializedData.Offset, package.Profile)
            clonedExport._archTypeReference = _archTypeReference
            clonedExport._unknownBytes_AfterArchetypeReference = _unknownBytes_AfterArchetypeReference?.ToArray()
            clonedExport._objectFlags32 = _objectFlags32
            clonedExport._objectFlags64 = _objectFlags64
            clonedExport._mainPackageName = _mainPackageName?.Clone()
            clonedExport._unknownBytes_AfterSerialOffset = _unknownBytes_AfterSerialOffset?.ToArray()
            clonedExport._componentMap = _componentMap
            clonedExport._exportFlags = _exportFlags
            clonedExport._exportFlags2Int = _exportFlags2Int
            clonedExport._exportFlags2Byte = _exportFlags2Byte
            clonedExport._netObjectCount = _netObjectCount
            ' Copies the list so the clone's net objects can change without affecting this export.
            clonedExport._netObjects = _netObjects?.ToArray().ToList()

            clonedExport._guid = _guid?.Clone()
            clonedExport._unknownBytes_AfterGuid = _unknownBytes_AfterGuid?.ToArray()
            clonedExport._unknownInt32_AfterGuid = _unknownInt32_AfterGuid
            clonedExport._forcedExport = _forcedExport

            Return clonedExport
        End Function

        ''' <summary>
        ''' After this, UpdateAndSaveName and UpdateAndSaveOffset write nothing until ReadData or
        ''' WriteData saves new positions.
        ''' </summary>
        Public Overrides Sub ClearPositions()
            _objectNamePosition = 0
            _serializedDataPosition = 0
        End Sub

        ''' <summary>
        ''' Empties the entry for the given profile. References are set to 0, flags and the data
        ''' size become zero, and the opaque byte blocks are replaced by new arrays of the lengths
        ''' the profile gives. The object name and the serialized-data offset keep their values.
        ''' </summary>
        Public Sub SetNull(ByVal profile As IPackageProfile)
            _classIndex.Update(0)
            _parentClassIndex.Update(0)
            _packageIndex.Update(0)

            If profile.FObjectExport.HasArchetypeReference Then
                _archTypeReference = 0
            End If

            If profile.FObjectExport.UnknownByteCount_AfterArchetypeReference > 0 Then
                _unknownBytes_AfterArchetypeReference = ByteArrays.Create(profile.FObjectExport.UnknownByteCount_AfterArchetypeReference)
            End If

            If profile.FObjectExport.HasObjectFlags64 Then
                _objectFlags64 = 0UL
            Else
                _objectFlags32 = 0UI
            End If

            If profile.FObjectExport.HasGuid AndAlso profile.FObjectExport.HasGuidAfterFlags Then
                _guid = New FGuid()
            End If
            
            ' Only the size is cleared; the offset keeps its value.
            _serializedData.Size = 0

            If profile.FObjectExport.UnknownByteCount_AfterSerialOffset > 0 Then
                _unknownBytes_AfterSerialOffset = ByteArrays.Create(profile.FObjectExport.UnknownByteCount_AfterSerialOffset)
            End If

            If profile.FObjectExport.HasComponentMap Then
                _componentMap = New TArray(Of FComponent)()
            End If

            If profile.FObjectExport.HasExportFlags Then
                _exportFlags = 0
                _forcedExport = False
            End If

            If profile.FObjectExport.HasExportFlags2 Then
                If profile.FObjectExport.HasExportFlags2AsByte Then
                    _exportFlags2Byte = 0
                Else
                    _exportFlags2int = 0
                End If
            End If

            ' For profiles with ExportFlags2, that field was just set to 0 above, so
            ' GetHasExtraData returns False and the net objects and the trailing GUID keep their
            ' old values. Only profiles without ExportFlags2 reach the resets below.
            If Not GetHasExtraData(profile) Then
                Return
            End If

            If profile.FObjectExport.HasNetObjectCount Then
                _netObjectCount = 0
                _netObjects = New List(Of Integer)()
            End If

            If profile.FObjectExport.HasGuid AndAlso Not profile.FObjectExport.HasGuidAfterFlags Then
                _guid = New FGuid()
            End If

            If profile.FObjectExport.UnknownByteCount_AfterGuid > 0 Then
                _unknownBytes_AfterGuid = ByteArrays.Create(profile.FObjectExport.UnknownByteCount_AfterGuid)
            End If
        End Sub
        
        ''' <summary>
        ''' Adds up the byte width of each field WriteData writes, in the same order and under the
        ''' same profile conditions. The GUID and the component map are counted only when they
        ''' exist.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile as IPackageProfile) As Long
            Dim size As Long = 0

            size += _classIndex.GetCalculatedLocalDataSize(profile)
            size += _parentClassIndex.GetCalculatedLocalDataSize(profile)
            size += _packageIndex.GetCalculatedLocalDataSize(profile)
            size += _objectName.GetCalculatedLocalDataSize(profile)

            If profile.FObjectExport.HasArchetypeReference Then
                size += 4
            End If

            size += profile.FObjectExport.UnknownByteCount_AfterArchetypeReference

            ' Object flags take 8 bytes with HasObjectFlags64 and 4 bytes otherwise.
            If profile.FObjectExport.HasObjectFlags64 Then
                size += 8
            Else
                size += 4
            End If

            If profile.FObjectExport.HasGuid AndAlso profile.FObjectExport.HasGuidAfterFlags AndAlso _guid IsNot Nothing Then
                size += _guid.GetCalculatedLocalDataSize(profile)
            End If

            If profile.FObjectExport.HasMainPackageName Then
                size += _mainPackageName.GetCalculatedLocalDataSize(profile)
            End If

            size += _serializedData.GetCalculatedLocalDataSize(profile)

            size += profile.FObjectExport.UnknownByteCount_AfterSerialOffset

            If profile.FObjectExport.HasComponentMap AndAlso _componentMap IsNot Nothing Then
                size += _componentMap.GetCalculatedLocalDataSize(profile)
            End If

            If profile.FObjectExport.HasExportFlags Then
                size += 4
            End If

            If profile.FObjectExport.HasExportFlags2 Then
                If profile.FObjectExport.HasExportFlags2AsByte Then
                    size += 1
                Else
                    size += 4
                End If
            End If

            ' Net objects cost 4 bytes for the count plus 4 bytes per entry, so three entries add
            ' 16.
            If GetHasExtraData(profile) Then
                If profile.FObjectExport.HasNetObjectCount Then
                    size += 4
                    
                    If _netObjects IsNot Nothing Then
                        size += _netObjects.Count * 4
                    End If
                End If

                If profile.FObjectExport.HasGuid AndAlso Not profile.FObjectExport.HasGuidAfterFlags AndAlso _guid IsNot Nothing Then
                    size += _guid.GetCalculatedLocalDataSize(profile)
                End If

                size += profile.FObjectExport.UnknownByteCount_AfterGuid

                ' Bit &H08 of the export flags adds one more Int32, under the same condition
                ' ReadData and WriteData use.
                If profile.FObjectExport.HasUnknownInt32IfExportFlag8_AfterSerialOffset AndAlso ((_exportFlags And 8) <> 0) Then
                    size += 4
                End If
            End If

            Return size
        End Function

        ''' <summary>
        ''' Reads the fields in the order the profile sets, saving the positions of the object name
        ''' and of the serialized-data record on the way.
        ''' </summary>
        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.FObjectExport.IsSupported Then
                Throw New NotSupportedException(profile.FObjectExport.UnsupportedProfileMessage)
            End If

            _classIndex.Read(reader, profile)

            ' Some profiles place the parent class after the object name instead of here; exactly
            ' one of the two reads runs.
            If Not profile.FObjectExport.IsParentClassAfterObjectName Then
                _parentClassIndex.Read(reader, profile)
            End If

            _packageIndex.Read(reader, profile)
            ' Saved before the read so that UpdateAndSaveName can later overwrite this exact spot.
            _objectNamePosition = reader.Position
            _objectName.Read(reader, profile)
            
            If profile.FObjectExport.IsParentClassAfterObjectName Then
                _parentClassIndex.Read(reader, profile)
            End If

            If profile.FObjectExport.HasArchetypeReference Then
                _archTypeReference = reader.ReadInt32(IODataType.Any)
            End If

            If profile.FObjectExport.UnknownByteCount_AfterArchetypeReference > 0 Then
                _unknownBytes_AfterArchetypeReference = reader.ReadBytes(profile.FObjectExport.UnknownByteCount_AfterArchetypeReference)
            End If

            If profile.FObjectExport.HasObjectFlags64 Then
                _objectFlags64 = reader.ReadUInt64()
            Else
                _objectFlags32 = reader.ReadUInt32(IODataType.Any)
            End If
            
            If profile.FObjectExport.HasGuid AndAlso profile.FObjectExport.HasGuidAfterFlags Then
                _guid = New FGuid()
                _guid.Read(reader, profile)
            End If

            If profile.FObjectExport.HasMainPackageName Then
                _mainPackageName = New UNameIndex()
                _mainPackageName.Read(reader, profile)
            End If

            ' These switches are set before _serializedData.Read because they change how that
            ' record is read.
            If profile.FObjectExport.HasLegacySerialOffset Then
                _serializedData.HasOffsetIfZeroSize = False
            End If

            If profile.FObjectExport.HasSerialDataOffset64 Then
                _serializedData.HasOffsets64 = True
            End If

            ' Saved before the read so that UpdateAndSaveOffset can later overwrite this record in
            ' place.
            _serializedDataPosition = reader.Position
            _serializedData.Read(reader, profile)

            If profile.FObjectExport.UnknownByteCount_AfterSerialOffset > 0 Then
                _unknownBytes_AfterSerialOffset = reader.ReadBytes(profile.FObjectExport.UnknownByteCount_AfterSerialOffset)
            End If

            If profile.FObjectExport.HasComponentMap Then
                _componentMap = New TArray(Of FComponent)()
                _componentMap.Read(reader, profile)
            End If

            If profile.FObjectExport.HasExportFlags Then
                _exportFlags = reader.ReadUInt32(IODataType.Any)
                _forcedExport = (_exportFlags And &H01) <> 0
            End If

            If profile.FObjectExport.HasExportFlags2 Then
                If profile.FObjectExport.HasExportFlags2AsByte Then
                    _exportFlags2Byte = reader.ReadByte()
                Else
                    _exportFlags2Int = reader.ReadUInt32(IODataType.Any)
                End If
            End If

            ' Everything after this point is extra data and is read only when GetHasExtraData
            ' allows it.
            If Not GetHasExtraData(profile) Then
                Return
            End If

            If profile.FObjectExport.HasNetObjectCount Then
                _netObjectCount = reader.ReadInt32(IODataType.Any)

                ' Counts above 100000 are rejected before any entries are read. A negative count
                ' reads no entries.
                If _netObjectCount > 100000 Then
                    Throw New InvalidOperationException($"FObjectExport: Incorrect NetObjectCount {_netObjectCount}")
                End If

                _netObjects = New List(Of Integer)()

                For i As Integer = 0 To _netObjectCount - 1
                    _netObjects.Add(reader.ReadInt32(IODataType.Any))
                Next
            End If

            If profile.FObjectExport.HasGuid AndAlso Not profile.FObjectExport.HasGuidAfterFlags Then
                _guid = New FGuid()
                _guid.Read(reader, profile)
            End If

            If profile.FObjectExport.UnknownByteCount_AfterGuid > 0 Then
                _unknownBytes_AfterGuid = reader.ReadBytes(profile.FObjectExport.UnknownByteCount_AfterGuid)
            End If

            If profile.FObjectExport.HasUnknownInt32IfExportFlag8_AfterSerialOffset AndAlso ((_exportFlags And &H08) <> 0) Then
                _unknownInt32_AfterGuid = reader.ReadInt32(IODataType.Any)
            End If
        End Sub

        ''' <summary>
        ''' Writes the fields in the same order ReadData reads them, and moves the two saved
        ''' positions to where this entry now sits in the output.
        ''' </summary>
        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.FObjectExport.IsSupported Then
                Throw New NotSupportedException(profile.FObjectExport.UnsupportedProfileMessage)
            End If

            _classIndex.Write(writer, profile)

            If Not profile.FObjectExport.IsParentClassAfterObjectName Then
                _parentClassIndex.Write(writer, profile)
            End If

            _packageIndex.Write(writer, profile)
            _objectNamePosition = writer.Position
            _objectName.Write(writer, profile)

            If profile.FObjectExport.IsParentClassAfterObjectName Then
                _parentClassIndex.Write(writer, profile)
            End If
            
            If profile.FObjectExport.HasArchetypeReference Then
                writer.WriteInt32(_archTypeReference)
            End If

            If profile.FObjectExport.UnknownByteCount_AfterArchetypeReference > 0 Then
                writer.WriteBytes(_unknownBytes_AfterArchetypeReference)
            End If

            If profile.FObjectExport.HasObjectFlags64 Then
                writer.WriteUInt64(_objectFlags64)
            Else
                writer.WriteUInt32(_objectFlags32)
            End If
            
            If profile.FObjectExport.HasGuid AndAlso profile.FObjectExport.HasGuidAfterFlags Then
                _guid.Write(writer, profile)
            End If

            If profile.FObjectExport.HasMainPackageName Then
                _mainPackageName.Write(writer, profile)
            End If

            If profile.FObjectExport.HasLegacySerialOffset Then
                _serializedData.HasOffsetIfZeroSize = False
            End If

            If profile.FObjectExport.HasSerialDataOffset64 Then
                _serializedData.HasOffsets64 = True
            End If

            _serializedDataPosition = writer.Position
            _serializedData.Write(writer, profile)

            If profile.FObjectExport.UnknownByteCount_AfterSerialOffset > 0 Then
                writer.WriteBytes(_unknownBytes_AfterSerialOffset)
            End If

            If profile.FObjectExport.HasComponentMap Then
                _componentMap.Write(writer, profile)
            End If

            If profile.FObjectExport.HasExportFlags Then
                writer.WriteUInt32(_exportFlags)
            End If

            If profile.FObjectExport.HasExportFlags2 Then
                If profile.FObjectExport.HasExportFlags2AsByte Then
                    writer.WriteByte(_exportFlags2Byte)
                Else
                    writer.WriteUInt32(_exportFlags2Int)
                End If
            End If

            If Not GetHasExtraData(profile) Then
                Return
            End If

            If profile.FObjectExport.HasNetObjectCount Then
                writer.WriteInt32(_netObjectCount)

                ' The loop uses _netObjectCount as its bound, not the list length.
                For i As Integer = 0 To _netObjectCount - 1
                    writer.WriteInt32(_netObjects(i))
                Next
            End If

            If profile.FObjectExport.HasGuid AndAlso Not profile.FObjectExport.HasGuidAfterFlags Then
                _guid.Write(writer, profile)
            End If

            If profile.FObjectExport.UnknownByteCount_AfterGuid > 0 Then
                writer.WriteBytes(_unknownBytes_AfterGuid)
            End If

            If profile.FObjectExport.HasUnknownInt32IfExportFlag8_AfterSerialOffset AndAlso ((_exportFlags And &H08) <> 0) Then
                writer.WriteInt32(_unknownInt32_AfterGuid)
            End If
        End Sub

        ''' <summary>
        ''' Profiles without ExportFlags2 always carry extra data. Otherwise extra data is present
        ''' only when the flag value, a byte or a UInt32 depending on the profile, is nonzero, so a
        ''' byte of 0 skips the rest.
        ''' </summary>
        Private Function GetHasExtraData(ByVal profile As IPackageProfile) As Boolean
            If Not profile.FObjectExport.HasExportFlags2 Then
                Return True
            End If

            If profile.FObjectExport.HasExportFlags2AsByte Then
                Return _exportFlags2Byte <> 0
            End If

            Return _exportFlags2int <> 0
        End Function
    End Class
End Namespace
