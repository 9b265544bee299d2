' Wraps one export object of a package and moves its serialized bytes between the package, an
' in-memory property collection and a raw trailing block. ReadAllData parses the object: ReadData
' takes optional header bytes and a net index (or, for unlisted classes, skipped bytes before the
' first property), then the properties, and records where the tail starts; ReadAllData then copies
' the tail bytes once. WriteData writes the same parts back in the same order, and
' GetPropertiesCalculatedLocalDataSize gives their total length. For export, offsets inside the
' bytes are rewritten relative to the object's start; LoadBinaryData makes them absolute again,
' and FinalizeObjectImport remaps names and references, ports properties and shifts later offsets.
' The flags _arePropertiesLoaded and _isImported decide whether a later read parses again, only
' seeks, or does nothing.
Imports UPK.Utils.IO.Readers
Imports System.Xml.Serialization
Imports UPK.Utils.IO.Writers
Imports System.IO.MemoryMappedFiles
Imports UPK.Utils.IO
Imports System.IO
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.GamePatches
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Core
Imports UPK.Utils.ObjectDescriptors
Imports System.Reflection

Namespace Adapters.Objects

    Public Class ObjectAdapter
        Inherits FileDataBase

        Implements IObjectAdapter

        ''' <summary>
        ''' Names of every PropertyType member plus five extra kind names and UConstants.Null;
        ''' ReadData reads no properties for a class whose name is in this list. The enum names are
        ''' cached once, but each get returns a newly concatenated array.
        ''' </summary>
        Private Shared ReadOnly Property BaseTypes As IEnumerable(Of String)
            Get
                If ObjectAdapter._baseTypes Is Nothing Then
                    ObjectAdapter._baseTypes = DirectCast([Enum].GetValues(GetType(PropertyType)), PropertyType()).
                        Select(Function(x) x.ToString()).
                        ToArray()
                End If

                Return ObjectAdapter._baseTypes.Concat(New String() {"Enum", "Const", "Function", "ComponentProperty", "State", UConstants.Null}).ToArray()
            End Get
        End Property
        ''' <summary>
        ''' Lazily filled on the first BaseTypes read.
        ''' </summary>
        Private Shared _baseTypes As IEnumerable(Of String)

#Region "Protected Properties"
#Region "Protected Readonly Properties"
        Protected ReadOnly _package As IPackageAdapter
        Protected ReadOnly _adapterFactory As IAdapterFactory
        Protected ReadOnly _value As IObjectExportAdapter

#End Region
#Region "Protected Fields"
        ''' <summary>
        ''' Set at the end of ReadData; while it is set, ReadData only seeks past the properties
        ''' instead of parsing them again. ClearData resets it.
        ''' </summary>
        Protected _arePropertiesLoaded As Boolean
#End Region
#End Region

#Region "Private Readonly Properties"
        Private ReadOnly _objectDescriptor As IObjectDescriptor

#End Region
#Region "Private Fields"
        Private _fileNameKey As String
        ''' <summary>
        ''' Range from the end of the properties through _endOffset, i.e. the trailing bytes kept
        ''' raw; ExtraDataSize reports its size, and ShiftLocalOffsets and UpdateAndSaveOffsets move
        ''' it.
        ''' </summary>
        Private _serializedDataRange As IDataRange
        ''' <summary>
        ''' Backs MarkedAsUpdated.
        ''' </summary>
        Private _markedAsModified As Boolean
        Protected _isNew As Boolean = False
        ''' <summary>
        ''' Header bytes, read and written only for classes in UConstants.SupportedClasses and only
        ''' when the profile gives a nonzero count.
        ''' </summary>
        Private _unknownBytes_BeforeNextIndex As Byte() = New Byte() {}
        ''' <summary>
        ''' Read and written only for supported classes when the profile has a net index; it adds 4
        ''' bytes to the calculated size.
        ''' </summary>
        Private _netIndex As Integer
        ''' <summary>
        ''' For classes outside SupportedClasses, the bytes skipped before the first property could
        ''' be read; they are written back verbatim before the properties and their count is
        ''' UnknownDataSizeBeforeProperties.
        ''' </summary>
        Private _unknownBytes_AfterNetIndex As Byte() = New Byte() {}
        ''' <summary>
        ''' Stays Nothing until ReadData reaches a branch that builds a collection; classes listed
        ''' in BaseTypes leave it Nothing.
        ''' </summary>
        Public Property _properties As ObjectPropertyCollection

#End Region
#Region "Protected Fields"
        ''' <summary>
        ''' Where the tail started before UpdateAndSaveOffsets last moved it.
        ''' </summary>
        Private _originalOffset As Long
        ''' <summary>
        ''' Offset of the object's last serialized byte, inclusive (LoadBinaryData sets it to offset
        ''' + length - 1); property reading and the tail range both end here.
        ''' </summary>
        Protected _endOffset As Long
        ''' <summary>
        ''' Set after an import so ReadAllData and ReadData return at once and the imported
        ''' properties are not replaced by the bytes still in the package; ClearData clears it.
        ''' </summary>
        Protected _isImported As Boolean

#End Region
#Region "Private Fields"
        ''' <summary>
        ''' Tail bytes after the properties, copied once by ReadAllData and written after the
        ''' properties by WriteData.
        ''' </summary>
        Private _serializedData As Byte()
        ''' <summary>
        ''' Cache for GetScannedExtraData; ClearData drops it so the next scan sees fresh tail
        ''' bytes.
        ''' </summary>
        Private _extraDataScan As IEnumerable(Of IScannedExtraData)

#End Region
#Region "Public Constructors"
        ''' <summary>
        ''' Only package, value and adapterFactory are checked for Nothing; objectDescriptor may be
        ''' Nothing here. The end offset starts at the export's own serialized end.
        ''' </summary>
        Public Sub New(ByVal package As IPackageAdapter,
                       ByVal adapterFactory As IAdapterFactory,
                       ByVal objectDescriptor As IObjectDescriptor,
                       ByVal value As IObjectExportAdapter)

            If package Is Nothing Then
                Throw New ArgumentNullException("package")
            End If

            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If

            If adapterFactory Is Nothing Then
                Throw New ArgumentNullException("adapterFactory")
            End If

            Me._package = package
            Me._adapterFactory = adapterFactory
            Me._value = value
            Me._objectDescriptor = objectDescriptor
            Me._endOffset = value.SerializedData.EndOffset

        End Sub

#End Region
#Region "Public Properties"
        ''' <summary>
        ''' Before the properties are read this gives an empty array rather than Nothing.
        ''' </summary>
        Public ReadOnly Property ObjectProperties As IEnumerable(Of FObjectPropertyAdapterBase) Implements IObjectAdapter.ObjectProperties
            Get
                If Me._properties Is Nothing Then

                    Return New FObjectPropertyAdapterBase() {}

                Else

                    Return Me._properties.Values

                End If

            End Get
        End Property

        Public ReadOnly Property Id As String Implements IObjectAdapter.Id
            Get
                Return Me.ObjectId.Id
            End Get
        End Property

        Public ReadOnly Property ObjectId As IObjectIdentifier Implements IObjectAdapter.ObjectId
            Get
                Return Me._value.ObjectId
            End Get
        End Property

        Public ReadOnly Property GroupName As String Implements IObjectAdapter.GroupName
            Get
                Return Me._value.Group.ReferenceName
            End Get
        End Property

        Public ReadOnly Property RootGroupName As String Implements IObjectAdapter.RootGroupName
            Get
                Return Me._value.ObjectId.RootGroupName
            End Get
        End Property

        Public ReadOnly Property ExportObject As IObjectExportAdapter Implements IObjectAdapter.ExportObject
            Get
                Return Me._value
            End Get
        End Property

        ''' <summary>
        ''' Only counts bytes skipped for classes outside SupportedClasses, so it is 0 for supported
        ''' classes and before reading.
        ''' </summary>
        Public ReadOnly Property UnknownDataSizeBeforeProperties As Long Implements IObjectAdapter.UnknownDataSizeBeforeProperties
            Get
                Return Me._unknownBytes_AfterNetIndex.Length
            End Get
        End Property

        Public ReadOnly Property SerializedDataRange As IDataRange Implements IObjectAdapter.SerializedDataRange
            Get
                Return Me._serializedDataRange
            End Get
        End Property

#End Region
#Region "Public Methods"
        ''' <summary>
        ''' Before properties are read there is nothing to relocate, so an empty set is given;
        ''' otherwise the collection supplies the records.
        ''' </summary>
        Public Overrides Function GetLocalOffsetRecords(ByVal profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)

            If Me._properties Is Nothing Then
                Return New ILocalOffsetRecord() {}
            End If
            Return Me._properties.GetLocalOffsetRecords(profile)

        End Function

        ''' <summary>
        ''' Empty before properties are read; the returned UNameIndex objects are the ones
        ''' FinalizeObjectImport rewrites in place.
        ''' </summary>
        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)

            If Me._properties Is Nothing Then
                Return New UNameIndex() {}
            End If
            Return Me._properties.GetNameIndices(profile)

        End Function

        ''' <summary>
        ''' Empty before properties are read; FinalizeObjectImport updates the returned references
        ''' in place.
        ''' </summary>
        Public Overrides Function GetObjectReferences(ByVal profile As IPackageProfile) As IEnumerable(Of UObjectReference)

            If Me._properties Is Nothing Then
                Return New UObjectReference() {}
            End If
            Return Me._properties.GetObjectReferences(profile)

        End Function

        ''' <summary>
        ''' The reader starts at the object's serialized offset. Calling it again costs little: the
        ''' properties are only skipped over and the tail is not copied again.
        ''' </summary>
        Public Sub LoadAllData() Implements IObjectAdapter.LoadAllData
            Using reader = Me._package.CreateReader(Me._value.SerializedData.Offset)
                Me.ReadAllData(reader, Me._package.Profile)
            End Using
        End Sub

        ''' <summary>
        ''' Walks the tail byte by byte and records, for every offset, the ways the bytes there
        ''' could be read: a name, an object reference, an Int16 import index and an ASCII letter. A
        ''' 10-byte tail gives 10 entries; the name check runs for indices 0 to 2, the reference
        ''' check for 0 to 6 and the Int16 check for 0 to 8, because each needs that many bytes
        ''' left.
        ''' </summary>
        Public Function GetScannedExtraData() As IEnumerable(Of IScannedExtraData) Implements IObjectAdapter.GetScannedExtraData
            If Me._extraDataScan Is Nothing Then
                ' The tail must be copied from the package before it can be scanned.
                If Me.UnsupportedData Is Nothing Then
                    Me.LoadAllData()
                End If

                Dim list As New List(Of IScannedExtraData)
                Using packageReader As New UUncompressedBinaryReader(Me.UnsupportedData, 0, Me._package.Profile.Id.Endianness)
                    Dim serialOffset As Long = packageReader.Position
                    ' Position inside a 4-byte group; an entry is flagged when it falls on index
                    ' 0, 4, 8 and so on.
                    Dim n As Integer = 0
                    Dim index As Integer = 0
                    Dim length As Integer = Me.UnsupportedData.Length
                    ' length counts the bytes still unscanned and drops by one each pass.
                    While length > 0
                        Dim localOffset As Long = packageReader.Position
                        Dim nameText As String = Nothing
                        Dim objectReferenceText As String = Nothing
                        Dim nameIndex As Int32? = Nothing
                        Dim import As Int16? = Nothing
                        Dim b As Byte = 0
                        Dim cValue As Char? = Nothing
                        ' A name is taken as an Int32 index followed by an Int32 number; it is
                        ' accepted only when the number is 0 and the index is positive and known
                        ' to the name provider.
                        If length >= 8 Then      'Check for Name
                            Dim index0 As Integer = packageReader.ReadInt32(IODataType.Any)
                            Dim number As Int32 = packageReader.ReadInt32(IODataType.Any)
                            If number = 0 AndAlso index0 > 0 AndAlso _package.Names.NameProvider.HasIndex(index0) Then
                                nameText = _package.Names.NameProvider.GetName(index0)
                            End If
                            ' Rewinds so the next reads start at the same byte.
                            packageReader.Seek(-8, SeekOrigin.Current)
                        End If
                        If length >= 4 Then      'Check for Object Reference
                            nameIndex = packageReader.ReadInt32(IODataType.Any)
                            ' Any nonzero value, negative or positive, is handed to the package to
                            ' resolve as an object reference.
                            If CBool(nameIndex) Then
                                objectReferenceText = _package.GetObjectReferenceString(nameIndex.Value)
                            End If

                            packageReader.Seek(-4, SeekOrigin.Current)
                        End If
                        If length >= 2 Then      'Check for Import Index
                            import = packageReader.ReadInt16()
                            packageReader.Seek(-2, SeekOrigin.Current)
                        End If
                        ' The only read that is not rewound, so each pass moves the reader on by
                        ' exactly one byte.
                        b = packageReader.ReadByte()
                        ' Only the ASCII letters A to Z (65 to 90) and a to z (97 to 122) are
                        ' recorded as characters.
                        If (b >= 65 AndAlso b <= 90) OrElse (b >= 97 AndAlso b <= 122) Then     'Check for char
                            cValue = Convert.ToChar(b)
                        End If
                        list.Add(New ScannedExtraData(index, n = 0, b, cValue, import, nameIndex, nameText, objectReferenceText))
                        length -= 1
                        n += 1
                        index += 1
                        If n = 4 Then
                            n = 0
                        End If
                    End While
                End Using
                ' Cached until ClearData.
                Me._extraDataScan = list
            End If

            Return Me._extraDataScan

        End Function

        ''' <summary>
        ''' Builds a patch entry: the object's current bytes with their local offsets made relative
        ''' to its start, tied to the export index so LoadObjectUpdate can apply it later.
        ''' </summary>
        Public Function GetPackagePatchEntry() As ObjectUpdate Implements IObjectAdapter.GetPackagePatchEntry

            'Load data
            Me.LoadAllData()

            'Read serialized data
            Dim serializedFileData As Byte() = Me.GetObjectBinaryData(Me._package.Profile)

            'Read local offsets updated
            Dim localOffsetRecordWrites As IEnumerable(Of ILocalOffsetRecord) = Me.GetExportLocalOffsetRecords(serializedFileData, Me._value.SerializedData.Offset, Me._package.Profile)

            Return New ObjectUpdate(Me._value.Index, localOffsetRecordWrites, serializedFileData)

        End Function
        Private Function GetObjectBinaryData(ByVal profile As IPackageProfile) As Byte()
            ' The buffer is sized from the calculated size, so the write must produce exactly that
            ' many bytes.
            Dim buffer As Byte() = Utils.ByteArrays.Create(Me.GetCalculatedLocalDataSize(profile))

            ' The writer's base is the object's serialized offset, matching the offsets used when
            ' the data was read.
            Using bw As New UUncompressedBinaryWriter(buffer, Me._value.SerializedData.Offset, profile.Id.Endianness)

                Me.Write(bw, profile)

            End Using

            Return buffer

        End Function

        ''' <summary>
        ''' Gives the local offset records shifted by the object's offset, and rewrites each offset
        ''' value stored in binaryData to be relative to serialOffset. For an object at 1000, a
        ''' stored offset of 1200 becomes 200.
        ''' </summary>
        Private Function GetExportLocalOffsetRecords(ByVal binaryData As Byte(), ByVal serialOffset As Long, ByVal profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Dim offsetRecords As IEnumerable(Of ILocalOffsetRecord) = Me.GetLocalOffsetRecords(profile)

            offsetRecords = offsetRecords.Select(Function(x As ILocalOffsetRecord) x.GetShiftedRecord(Me._value.SerializedData.Offset)).
                ToArray()

            If offsetRecords.Any Then

                ' The reader and the MemoryStream share the same array, so the rewrite happens in
                ' place in binaryData.
                Using binaryReader As New UUncompressedBinaryReader(binaryData, 0, profile.Id.Endianness),
                        memoryStream As New MemoryStream(binaryData),
                        binaryWriter As New UUncompressedBinaryWriter(memoryStream, DataRange.FromSize(0, 0), profile.Id.Endianness)

                    For Each localOffsetRecord As ILocalOffsetRecord In offsetRecords

                        Dim localOffset As Long = localOffsetRecord.ReadOffset(binaryReader)

                        localOffsetRecord.WriteOffset(binaryWriter, localOffset - serialOffset)

                    Next

                End Using

            End If

            ' These shifted records travel with the data so LoadBinaryData can find the same
            ' fields again.
            Return offsetRecords

        End Function
        Public Function GetBinaryDataExport(ByVal filePath As String) As IObjectBinaryDataExport Implements IObjectAdapter.GetBinaryDataExport

            'Load data
            Me.LoadAllData()

            'Read serialized data
            Dim serializedFileData As Byte() = Me.GetObjectBinaryData(Me._package.Profile)

            'Read local offsets updated
            Dim localOffsetRecordWrites As IEnumerable(Of ILocalOffsetRecord) = Me.GetExportLocalOffsetRecords(serializedFileData, Me._value.SerializedData.Offset, Me._package.Profile)

            'Get name entries
            Dim nameIndices As IEnumerable(Of UNameIndex) = Me.GetNameIndices(Me._package.Profile)
            ' Distinct and sorted, so 5, 3, 5 gives 3, 5; indices with no name entry are dropped
            ' below.
            Dim expNames As Integer() = nameIndices.Select(Function(x) x.NameIndex).Distinct().OrderBy(Function(x) x).ToArray()
            Dim exportBinaryNames As New List(Of NameEntryExport)
            For Each nameIndex As Integer In expNames
                Dim nameEntryExport As NameEntryExport = Me._package.Names.GetNameEntryExport(nameIndex)

                If nameEntryExport IsNot Nothing Then
                    exportBinaryNames.Add(nameEntryExport)

                End If

            Next

            'Get object references
            Dim objectReferences As IEnumerable(Of UObjectReference) = Me.GetObjectReferences(Me._package.Profile)
            ' Same treatment for object references: each index once, in ascending order; those
            ' without an entry are left out.
            Dim objectReferenceIndices As List(Of Integer) = objectReferences.Select(Function(x) x.Index).Distinct().OrderBy(Function(x) x).ToList()
            Dim exportBinaryObjectReferences As New List(Of ObjectReferenceEntryExport)
            For Each objectIndex As Integer In objectReferenceIndices
                Dim objectReferenceEntryExport As ObjectReferenceEntryExport = Me._package.GetObjectReferenceEntryExport(objectIndex)

                If objectReferenceEntryExport IsNot Nothing Then
                    exportBinaryObjectReferences.Add(objectReferenceEntryExport)

                End If

            Next

            Return New ObjectBinaryDataExport(filePath,
                                              Me._package.Profile,
                                              Me._value.ClassName,
                                              localOffsetRecordWrites,
                                              exportBinaryNames,
                                              exportBinaryObjectReferences,
                                              serializedFileData)

        End Function

        ''' <summary>
        ''' The export itself acts as the name provider, so name indices in its bytes resolve
        ''' against the names it carries.
        ''' </summary>
        Public Function LoadBinaryDataExport(ByVal export As IObjectBinaryDataExport) As LoadObjectImportResult Implements IObjectAdapter.LoadBinaryDataExport

            Return Me.LoadBinaryData(export.SerializedData, export.LocalOffsetRecords, export.Profile, export)

        End Function

        ''' <summary>
        ''' Replaces the object's content with imported bytes. Stored offsets are made absolute, the
        ''' cached state is cleared, and the data is parsed again with the given name provider in
        ''' place. The result compares the old and new properties.
        ''' </summary>
        Public Function LoadBinaryData(ByVal serializedData As Byte(),
                                       ByVal localOffsetRecords As IEnumerable(Of ILocalOffsetRecord),
                                       ByVal profile As IPackageProfile,
                                       ByVal nameProvider As INameProvider) As LoadObjectImportResult Implements IObjectAdapter.LoadBinaryData
            'Assign serialized data
            Me._endOffset = Me._value.SerializedData.Offset + serializedData.Length - 1

            ' Taken before ClearData and the new read replace the collection.
            Dim originalProperties As IEnumerable(Of FObjectPropertyAdapterBase) = New FObjectPropertyAdapterBase() {}
            If Me._properties IsNot Nothing Then
                originalProperties = Me._properties.Values
            End If

            ' Works on a copy, so the offset rewrite does not change the caller's array.
            Dim toCompressedData As Byte() = serializedData.ToArray()


            'Update Offsets
            If localOffsetRecords.Any Then

                Using binaryReader0 As New UUncompressedBinaryReader(toCompressedData, 0, profile.Id.Endianness),
                        memoryStream As New MemoryStream(toCompressedData),
                        bw As New UUncompressedBinaryWriter(memoryStream, DataRange.FromSize(0, 0), profile.Id.Endianness)

                    For Each localOffsetRecord As ILocalOffsetRecord In localOffsetRecords

                        Dim localOffset As Long = localOffsetRecord.ReadOffset(binaryReader0)

                        ' Reverse of the export step: a relative 200 for an object at 1000 is
                        ' stored as 1200.
                        localOffsetRecord.WriteOffset(bw, localOffset + Me._value.SerializedData.Offset)

                    Next

                End Using

            End If


            'Clear data
            Me.ClearData()

            'Replace names
            Me._package.Names.SetNameProvider(nameProvider)

            ' The name provider is always restored in Finally, even when reading the imported
            ' bytes throws.
            Try
                ' ClearData has just reset _isImported and _arePropertiesLoaded, so this read
                ' parses the imported bytes in full.
                Using reader As New UUncompressedBinaryReader(toCompressedData, Me._value.SerializedData.Offset, profile.Id.Endianness)

                    'Replace imported properties
                    Me.ReadAllData(reader, profile)

                End Using
            Finally
                Me._package.Names.ResetNameProvider()
            End Try

            'Calculate imported properties size
            Dim importedDataSize As Long = Me._properties.GetCalculatedLocalDataSize(profile)
            Dim loadResult As New LoadObjectImportResult(originalProperties, importedDataSize, Me._properties.Values, Me.PreserveDuringImportPropertyNames, Me.MandatoryImportPropertyNames)

            ' From here on, reads will not replace the imported properties with package bytes.
            Me._isImported = True
            Me._endOffset = Me._value.SerializedData.EndOffset

            Return loadResult

        End Function

        ''' <summary>
        ''' Needs the properties to have been read, since _properties is used directly.
        ''' </summary>
        Public Sub RemoveProperties(ByVal propertyNames As IEnumerable(Of String)) Implements IObjectAdapter.RemoveProperties
            Me._properties.RemoveProperties(propertyNames)
        End Sub

        ''' <summary>
        ''' Finishes an import in order: remap names and references, port the imported properties if
        ''' the profile differs, add the restored properties, port again, then shift later offsets
        ''' by how much the properties grew or shrank.
        ''' </summary>
        Public Function FinalizeObjectImport(ByVal restoredProperties As IEnumerable(Of FObjectPropertyAdapterBase),
                                              ByVal originalPropertiesSize As Long,
                                              ByVal remappings As IReferenceRemapper,
                                              ByVal profile As IPackageProfile) As IEnumerable(Of KeyValuePair(Of String, String)) Implements IObjectAdapter.FinalizeObjectImport
            ' Messages are keyed "Warning" or "Error".
            Dim result As New List(Of KeyValuePair(Of String, String))

            ' Any exception becomes a single "Error" entry instead of being thrown; steps already
            ' done stay applied.
            Try

                ' Update names and object references using remappings
                Dim nameIndices As IEnumerable(Of UNameIndex) = Me.GetNameIndices(Me._package.Profile)
                For Each iNameIndex As UNameIndex In nameIndices
                    ' Changes the indices in place inside the property collection, since these are
                    ' the collection's own UNameIndex objects.
                    iNameIndex.NameIndex = remappings.GetRemappedNameIndex(iNameIndex.NameIndex)
                Next

                Dim objectReferences As IEnumerable(Of UObjectReference) = Me.GetObjectReferences(Me._package.Profile)
                For Each objectReference As UObjectReference In objectReferences
                    objectReference.Update(remappings.GetRemappedObjectReference(objectReference.Index))
                Next

                'Port properties
                Dim portWarnings As IEnumerable(Of String) = New String() {}
                ' Porting happens only when the profile id text or the platform differs from the
                ' package's profile.
                If profile.Id.ToString() <> Me._package.Profile.Id.ToString() OrElse profile.Id.Platform <> Me._package.Profile.Id.Platform Then
                    'Port new properties
                    portWarnings = Me._properties.Port(profile, Me._package.Profile)
                    result.AddRange(portWarnings.Distinct().Select(Function(x) New KeyValuePair(Of String, String)("Warning", x)).ToArray())

                End If

                'Add updated properties
                Me._properties.AddProperties(restoredProperties)

                ' Runs after AddProperties so the restored properties are ported too, this time
                ' through the object's own Port.
                If profile.Id.ToString() <> Me._package.Profile.Id.ToString() OrElse profile.Id.Platform <> Me._package.Profile.Id.Platform Then
                    'Port already existing properties
                    portWarnings = Me.Port(profile, Me._package.Profile)
                    result.AddRange(portWarnings.Distinct().Select(Function(x) New KeyValuePair(Of String, String)("Warning", x)).ToArray())

                End If

                'Calculate and save changed records
                Dim finalPropertiesSize As Long = Me._properties.GetCalculatedLocalDataSize(Me._package.Profile)
                ' For example, 120 bytes before and 150 after gives +30, which shifts this
                ' object's local offsets.
                Dim sizeDiff As Long = finalPropertiesSize - originalPropertiesSize

                If sizeDiff <> 0 Then
                    Me.ShiftLocalOffsets(sizeDiff, Me._package.Profile)

                End If

                ' Marked imported again so later loads keep these properties.
                Me._isImported = True
                Me._endOffset = Me._value.SerializedData.EndOffset

            Catch ex As Exception

                result.Add(New KeyValuePair(Of String, String)("Error", ex.Message))

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Applies a patch entry in the package's own profile, so no porting happens, and there are
        ''' no restored properties; only remapping can change the size.
        ''' </summary>
        Public Function LoadObjectUpdate(ByVal objectUpdate As ObjectUpdate,
                                         ByVal nameProvider As INameProvider,
                                         ByVal remapper As IReferenceRemapper) As IEnumerable(Of KeyValuePair(Of String, String)) Implements IObjectAdapter.LoadObjectUpdate

            Dim loadResult As LoadObjectImportResult = Me.LoadBinaryData(objectUpdate.SerializedData, objectUpdate.LocalOffsetRecords, Me._package.Profile, nameProvider)

            Return Me.FinalizeObjectImport(New FObjectPropertyAdapterBase() {},
                                           loadResult.ImportedPropertiesSize,
                                           remapper,
                                           Me._package.Profile)


        End Function


        ''' <summary>
        ''' Also moves the tail range by the same amount and keeps its size.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(ByVal increment As Long, ByVal profile As IPackageProfile)
            MyBase.ShiftLocalOffsets(increment, profile)
            If Me._serializedDataRange IsNot Nothing Then
                Me._serializedDataRange = DataRange.FromSize(Me._serializedDataRange.Offset + increment, Me._serializedDataRange.Size)

            End If

        End Sub

        ''' <summary>
        ''' Same total as the read size: header, properties and tail.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long

            Return Me.GetPropertiesCalculatedLocalDataSize(profile)

        End Function


        Public Overridable Sub Print() Implements IObjectAdapter.Print
            For Each prop As FObjectPropertyAdapterBase In Me._properties.Values
            Next
        End Sub

        ''' <summary>
        ''' Parses the properties first (no tail copy) to learn where the tail starts. The tail
        ''' moves only if it starts after minOffset: a tail at 500 with minOffset 400 and increment
        ''' 16 moves to 516. With no minOffset nothing moves.
        ''' </summary>
        Public Overridable Sub UpdateAndSaveOffsets(ByVal increment As Long, ByVal minOffset? As Long) Implements IObjectAdapter.UpdateAndSaveOffsets
            'Read the data first
            Using reader As IUBinaryReader = Me._package.CreateReader(Me.ExportObject.SerializedData.Offset)
                Me.ReadData(reader, Me._package.Profile)
            End Using

            'Save Modified Offsets
            If minOffset IsNot Nothing AndAlso Me._serializedDataRange IsNot Nothing AndAlso Me._serializedDataRange.Offset > minOffset.Value Then
                Me._originalOffset = Me._serializedDataRange.Offset

                Me._serializedDataRange = DataRange.FromSize(Me._serializedDataRange.Offset + increment, Me._serializedDataRange.Size)

            End If

        End Sub

        Public Overrides Function ToString() As String

            Return Me.Id

        End Function

        ''' <summary>
        ''' Drops the cached tail, scan and skipped bytes and resets both flags, so the next read
        ''' parses again. The header bytes, net index, collection and tail range are kept until that
        ''' read replaces them.
        ''' </summary>
        Public Overrides Sub ClearData()

            MyBase.ClearData()

            Me._unknownBytes_AfterNetIndex = New Byte() {}
            Me._serializedData = Nothing
            Me._extraDataScan = Nothing
            Me._arePropertiesLoaded = False
            Me._isImported = False

        End Sub

#End Region
#Region "Protected Properties"
        ''' <summary>
        ''' The tail bytes by default; GetScannedExtraData scans whatever this gives.
        ''' </summary>
        Protected Overridable ReadOnly Property UnsupportedData As Byte()
            Get
                Return Me._serializedData

            End Get
        End Property

        ''' <summary>
        ''' Empty by default; passed into LoadObjectImportResult.
        ''' </summary>
        Protected Overridable ReadOnly Property PreserveDuringImportPropertyNames As IEnumerable(Of String)
            Get
                Return New String() {}

            End Get
        End Property

        ''' <summary>
        ''' Empty by default; passed into LoadObjectImportResult.
        ''' </summary>
        Protected Overridable ReadOnly Property MandatoryImportPropertyNames As IEnumerable(Of String)
            Get
                Return New String() {}

            End Get
        End Property

        ''' <summary>
        ''' 0 until ReadData has set the tail range.
        ''' </summary>
        Public Overridable ReadOnly Property ExtraDataSize As Long Implements IObjectAdapter.ExtraDataSize
            Get
                If Me._serializedDataRange Is Nothing Then
                    Return 0

                Else
                    Return Me._serializedDataRange.Size

                End If

            End Get
        End Property

        Public Property MarkedAsUpdated As Boolean Implements IObjectAdapter.MarkedAsUpdated
            Get
                Return Me._markedAsModified

            End Get
            Set(ByVal value As Boolean)
                Me._markedAsModified = value

            End Set
        End Property

        Public Property IsNew As Boolean Implements IObjectAdapter.IsNew
            Get
                Return Me._isNew

            End Get
            Set(ByVal value As Boolean)
                Me._isNew = value

            End Set
        End Property

#End Region
#Region "Protected Methods"
        ''' <summary>
        ''' Reads the properties and data tail.
        ''' </summary>
        ''' <param name="reader"></param>
        ''' <param name="profile"></param>
        Protected Overridable Sub ReadAllData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)

            ' After an import, the package bytes are stale, so nothing is read.
            If Me._isImported Then
                Return

            End If

            ' A second read only skips the properties, which may have been edited since, so their
            ' read size is checked on the first read only.
            If Me._arePropertiesLoaded Then Me.ReadData(reader, profile) Else Me.Read(reader, profile)

            ' The reader sits at the tail's start here, after either a full parse or a seek, and
            ' the size comes from the range ReadData set.
            If Me._serializedData Is Nothing Then
                Me._serializedData = reader.ReadBytes(Me._serializedDataRange.Size)

            End If

        End Sub

        ''' <summary>
        ''' Reads the properties.
        ''' </summary>
        ''' <param name="reader"></param>
        ''' <param name="profile"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)

            If Me._isImported Then
                Return

            End If

            ' Checked on every call, rereads included.
            If Not profile.Object.IsSupported Then
                Throw New NotSupportedException(profile.Object.UnsupportedProfileMessage)

            End If

            'Return if already loaded
            ' The reader goes to where the properties ended when they were read: edited properties
            ' may have another size than the bytes still in the package.
            If Me._arePropertiesLoaded Then
                ' Seeks to the tail start found on the first read.
                reader.Seek(Me._serializedDataRange.Offset, SeekOrigin.Begin)

                Return

            End If

            ' For supported classes the layout is fixed: optional header bytes, optional net
            ' index, then properties up to _endOffset.
            If UConstants.SupportedClasses.Contains(Me._value.ClassName) Then


                If profile.Object.UnknownByteCount_BeforeNextIndex > 0 Then
                    Me._unknownBytes_BeforeNextIndex = reader.ReadBytes(profile.Object.UnknownByteCount_BeforeNextIndex)
                End If

                If profile.Object.HasNetIndex Then
                    Me._netIndex = reader.ReadInt32(IODataType.Any)
                End If

                Me._properties = New ObjectPropertyCollection(Me._package, Me._adapterFactory, Me._value.ClassName, Me._objectDescriptor)

                Me._properties.TryRead(reader, profile, Me._endOffset, True)

            ElseIf Not ObjectAdapter.BaseTypes.Contains(Me._value.ClassName) Then
                'Custom serializer

                Dim startPos As Long = reader.Position()
                ' Bytes from the current position through the inclusive end: position 1000 with
                ' end 1099 gives 1099 - 999 = 100.
                Dim propertiesSize As Long = Me._endOffset - (reader.Position - 1)
                Me._properties = New ObjectPropertyCollection(Me._package, Me._adapterFactory, Me._value.ClassName, Me._objectDescriptor)
                'Bit of a hack here, but we'll read up to 512 unknown bytes until we find a property or end of stream. Property needs to exist to be useful
                For i As Long = 0 To Math.Min(512, propertiesSize) - 1
                    ' Tries a read at each byte; each failure takes one byte into the skipped
                    ' buffer, for at most min(512, propertiesSize) tries.
                    If Me._properties.TryRead(reader, profile, Me._endOffset, False) Then
                        Exit For
                    Else
                        Dim b As Byte = reader.ReadByte
                        Me._unknownBytes_AfterNetIndex = Me._unknownBytes_AfterNetIndex.Append(b).ToArray
                    End If
                Next

                ' If no property turned up, the skipped bytes are discarded and the reader goes
                ' back, so every byte becomes tail.
                If Not Me._properties.Values.Any Then
                    Me._unknownBytes_AfterNetIndex = New Byte() {}
                    reader.Seek(startPos, SeekOrigin.Begin)
                End If

            Else
                'Zero length Property
            End If
            ' The tail begins wherever property reading stopped and ends at _endOffset.
            Me._arePropertiesLoaded = True
            Me._serializedDataRange = DataRange.FromOffsets(reader.Position, Me._endOffset)
        End Sub

        ''' <summary>
        ''' Updates the offsets.
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <param name="profile"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)

            ' Same order as reading: header or skipped bytes, properties, then the raw tail.
            Me.WriteProperties(writer, profile)

            If Not Me._serializedData Is Nothing Then
                writer.WriteBytes(Me._serializedData)

            End If

        End Sub

        Protected Sub WriteProperties(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)

            ' The same class test as in ReadData picks the header layout, so reading and writing
            ' agree.
            If UConstants.SupportedClasses.Contains(Me._value.ClassName) Then

                If profile.Object.UnknownByteCount_BeforeNextIndex > 0 Then
                    writer.WriteBytes(Me._unknownBytes_BeforeNextIndex)

                End If

                If profile.Object.HasNetIndex Then
                    writer.WriteInt32(Me._netIndex)

                End If

            ElseIf Not Me._unknownBytes_AfterNetIndex.Length = 0 Then
                writer.WriteBytes(Me._unknownBytes_AfterNetIndex)

            End If

            ' Classes listed in BaseTypes have no collection and write only their tail.
            If Me._properties IsNot Nothing Then
                Me._properties.Write(writer, profile)
            End If

        End Sub

        ''' <summary>
        ''' Gives the first property with this name and type, or Nothing; the collection must
        ''' already exist.
        ''' </summary>
        Protected Function GetProperty(Of TProperty As FObjectPropertyAdapterBase)(ByVal name As String) As TProperty

            Return Me._properties.Values.OfType(Of TProperty).
                FirstOrDefault(Function(x) x.Name = name)

        End Function

        Protected Function HasProperty(ByVal name As String) As Boolean

            Return Me._properties.HasProperty(name)

        End Function

        Protected Sub RemoveProperty(ByVal name As String)

            Me._properties.RemoveProperty(name)

        End Sub

        ''' <summary>
        ''' Creates the property if it is missing, but only when its name is already in the
        ''' package's names; otherwise nothing changes.
        ''' </summary>
        Protected Sub UpdateIntProperty(ByVal propertyName As String, ByVal value As Integer)
            Dim iProperty As FObjectIntPropertyAdapter =
                Me.GetOrCreateProperty(Of FObjectIntPropertyAdapter)(propertyName, PropertyType.IntProperty, Function(p, t) New FObjectIntPropertyAdapter(p, t))

            If iProperty IsNot Nothing Then
                iProperty.Update(value)

            End If

        End Sub

        ''' <summary>
        ''' Same create-if-missing rule; the value is stored as a name adapter built by the factory.
        ''' </summary>
        Protected Sub UpdateUNameProperty(ByVal propertyName As String, ByVal nameIndex As UNameIndex)
            Dim uNameProperty As FObjectNamePropertyAdapter =
                Me.GetOrCreateProperty(Of FObjectNamePropertyAdapter)(propertyName, PropertyType.NameProperty, Function(p, t) New FObjectNamePropertyAdapter(p, t))

            If uNameProperty IsNot Nothing Then

                Dim name As INameAdapter = Me._adapterFactory.CreateNameAdapter(nameIndex)

                uNameProperty.Update(name)

            End If

        End Sub

        ''' <summary>
        ''' Same create-if-missing rule, for a string value.
        ''' </summary>
        Protected Sub UpdateStrProperty(ByVal propertyName As String, ByVal value As String)
            Dim strProperty As FObjectStrPropertyAdapter =
                Me.GetOrCreateProperty(Of FObjectStrPropertyAdapter)(propertyName, PropertyType.StrProperty, Function(p, t) New FObjectStrPropertyAdapter(p, t))

            If strProperty IsNot Nothing Then
                strProperty.UpdateStringValue(value)

            End If

        End Sub

        ''' <summary>
        ''' Read size and write size are computed the same way.
        ''' </summary>
        Protected Overrides Function GetCalculatedReadSize(ByVal profile As IPackageProfile) As Long
            Return Me.GetPropertiesCalculatedLocalDataSize(profile)
        End Function


        ''' <summary>
        ''' Adds up the parts WriteData writes. A supported class with 4 header bytes, a net index,
        ''' 60 bytes of properties and a 10-byte tail gives 4 + 4 + 60 + 10 = 78.
        ''' </summary>
        Private Function GetPropertiesCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            'Size of unknown Bytes before NetIndex
            Dim result As Long = 0
            If UConstants.SupportedClasses.Contains(Me._value.ClassName) Then
                result += profile.Object.UnknownByteCount_BeforeNextIndex
                If Me._package.Profile.Object.HasNetIndex Then
                    result += 4

                End If
            Else
                result += Me._unknownBytes_AfterNetIndex.Length

            End If


            If Me._properties IsNot Nothing Then
                result += Me._properties.GetCalculatedLocalDataSize(profile)

            End If


            If Me._serializedData IsNot Nothing Then
                result += Me._serializedData.Length

            End If

            Return result

        End Function


        ''' <summary>
        ''' Looks up the property by name and type; if it is missing and its name is known, it
        ''' builds a tag in the profile's tag format, creates the property with the given factory
        ''' function and adds it to the collection.
        ''' </summary>
        Private Function GetOrCreateProperty(Of TObjectProperty As FObjectPropertyAdapterBase)(
            ByVal propertyName As String,
            ByVal type As PropertyType,
            ByVal create As Func(Of IPackageAdapter, IFObjectPropertyTagAdapter, TObjectProperty)) As TObjectProperty

            Dim objectProperty As TObjectProperty = Me.GetProperty(Of TObjectProperty)(propertyName)

            If objectProperty Is Nothing AndAlso Me._package.Names.HasName(propertyName) Then

                Dim fpropertyTag As IFObjectPropertyTagAdapter

                ' Profiles whose tags store the type as Int16 need the Int16 tag adapter.
                If Me._package.Profile.Object.FPropertyTag.HasTypeInt16 Then
                    fpropertyTag = FObjectPropertyInt16TypeTagAdapter.FromType(Me._package, Me._adapterFactory, Me._value.ClassName, Me._objectDescriptor, propertyName, type, Me._package.Profile)

                Else
                    fpropertyTag = FObjectPropertyTagAdapter.FromType(Me._package, Me._adapterFactory, Me._value.ClassName, Me._objectDescriptor, propertyName, type, Me._package.Profile)

                End If

                objectProperty = create.Invoke(Me._package, fpropertyTag)

                Me._properties.AddProperty(objectProperty)

            End If

            ' Nothing when the property was missing and its name is not in the package.
            Return objectProperty

        End Function
#End Region
#Region "Private Methods"
#End Region

    End Class

End Namespace
