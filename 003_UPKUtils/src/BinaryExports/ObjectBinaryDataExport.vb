Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    ''' <summary>
    ''' Reads and writes a standalone little-endian file holding one object's serialized bytes.
    ''' Alongside them it stores the offset records, name entries and object references those bytes
    ''' depend on, plus the object's class name. Either construct it with a path and call Read, or
    ''' pass everything to the full constructor and call Write; the path-only constructor leaves the
    ''' arrays, data and profile unset until Read runs. The header stores package and licensee
    ''' versions, then a platform or endianness value depending on the file version, and Read
    ''' rebuilds a package profile from these. Name lookups match each entry's stored index rather
    ''' than its list position.
    ''' </summary>
    Public Class ObjectBinaryDataExport
        Implements IObjectBinaryDataExport

        ''' <summary>
        ''' Stamped by the full constructor, so every file written from in-memory data uses the
        ''' version 4 layout.
        ''' </summary>
        Private Const LatestVersion As Integer = 4

        Private ReadOnly _filePath As String
        Private _fileVersion As Integer
        Private _packageVersion As Integer
        Private _licenseeVersion As Integer
        Private _platform As Platforms
        ''' <summary>
        ''' Describes the source package data only; the export file itself is always read and
        ''' written little-endian.
        ''' </summary>
        Private _endianness As Endianness
        Private _objectClassName As String
        Private _serializeData As Byte()
        Private _localOffsetRecords As TArray(Of LocalOffsetRecord)
        Private _nameEntries As TArray(Of NameEntryExport)
        Private _objectReferences As TArray(Of ObjectReferenceEntryExport)
        Private _profile As IPackageProfile

        Public Sub New(filePath As String)

            If String.IsNullOrEmpty(filePath) Then Throw New ArgumentNullException(NameOf(filePath))

            _filePath = filePath

        End Sub

        Public Sub New(filePath As String,
                       profile As IPackageProfile,
                       objectClassName As String,
                       localOffsetRecords As IEnumerable(Of ILocalOffsetRecord),
                       nameEntries As IEnumerable(Of NameEntryExport),
                       objectReferences As IEnumerable(Of ObjectReferenceEntryExport),
                       serializeData As Byte())

            ' Chaining to the path constructor rejects a null or empty path before anything is
            ' copied.
            Me.New(filePath)

            _profile = profile
            _packageVersion = profile.Id.FileVersion
            _licenseeVersion = profile.Id.LicenseeVersion
            _endianness = profile.Id.Endianness
            _platform = profile.Id.Platform
            _fileVersion = LatestVersion

            _localOffsetRecords = New TArray(Of LocalOffsetRecord)()
            ' Each record must actually be a LocalOffsetRecord, since it is converted implicitly
            ' to the array's element type; other ILocalOffsetRecord implementations fail that
            ' conversion.
            For Each record In localOffsetRecords

                _localOffsetRecords.AddItem(record)

            Next

            _nameEntries = New TArray(Of NameEntryExport)()
            For Each nameEntry In nameEntries

                _nameEntries.AddItem(nameEntry)

            Next

            _objectReferences = New TArray(Of ObjectReferenceEntryExport)()
            For Each objRef In objectReferences

                _objectReferences.AddItem(objRef)

            Next

            _objectClassName = objectClassName
            _serializeData = serializeData

        End Sub

        Public ReadOnly Property ObjectClassName As String
            Get
                Return _objectClassName
            End Get
        End Property

        Public ReadOnly Property PackageVersion As Integer
            Get
                Return _packageVersion
            End Get
        End Property

        Public ReadOnly Property LicenseeVersion As Integer
            Get
                Return _licenseeVersion
            End Get
        End Property

        Public ReadOnly Property Endianness As Endianness
            Get
                Return _endianness
            End Get
        End Property

        Public ReadOnly Property Platform As Platforms
            Get
                Return _platform
            End Get
        End Property

        Public ReadOnly Property NameEntries As IEnumerable(Of NameEntryExport)
            Get
                Return _nameEntries.Items
            End Get
        End Property

        Public ReadOnly Property ObjectReferences As IEnumerable(Of ObjectReferenceEntryExport)
            Get
                Return _objectReferences.Items
            End Get
        End Property

        Public ReadOnly Property SerializedData As Byte() Implements IObjectBinaryDataExport.SerializedData
            Get
                Return _serializeData
            End Get
        End Property

        Public ReadOnly Property SerializedDataSize As Integer
            Get
                Return _serializeData.Length
            End Get
        End Property

        Public ReadOnly Property LocalOffsetRecords As IEnumerable(Of ILocalOffsetRecord) Implements IObjectBinaryDataExport.LocalOffsetRecords
            Get
                ' ToArray gives callers a separate snapshot viewed through the interface, so
                ' changes to the internal array do not show through it.
                Return _localOffsetRecords.Items.OfType(Of ILocalOffsetRecord)().ToArray()
            End Get
        End Property

        Public ReadOnly Property Profile As IPackageProfile Implements IObjectBinaryDataExport.Profile
            Get
                Return _profile
            End Get
        End Property

        Public Function HasIndex(nameIndex As Integer) As Boolean Implements INameProvider.HasIndex

            ' Linear scan matching each entry's stored Index, not its position in the list.
            Return _nameEntries.Items.Any(Function(x) x.Index = nameIndex)

        End Function

        Public Function GetName(nameIndex As Integer) As String Implements INameProvider.GetName

            ' First throws when no entry has the index, so call HasIndex first; with duplicate
            ' indexes the earliest entry wins.
            Return _nameEntries.Items.First(Function(x) x.Index = nameIndex).StringValue

        End Function

        Public Sub Read()

            ' The reader is fixed to little-endian no matter which endianness the header records
            ' for the package.
            Using reader = New UUncompressedBinaryReader(New System.IO.FileInfo(_filePath), 0, Endianness.LittleEndian)

                Dim tag = New FString()
                tag.Read(reader, True)

                ' The tag is checked first, so a foreign file fails before any version field is
                ' trusted.
                If tag.ToString() <> UConstants.ObjectExportTag Then

                    Throw New InvalidOperationException("This file is not an object data export file")

                End If

                _fileVersion = reader.ReadInt32(IODataType.Any)

                ' Versions below 2 are refused, but versions above 4 are accepted and take the PC
                ' little-endian defaults below.
                If _fileVersion < 2 Then

                    Throw New InvalidOperationException($"Unsupported file version {_fileVersion}")

                End If

                _packageVersion = reader.ReadInt32(IODataType.Any)
                _licenseeVersion = reader.ReadInt32(IODataType.Any)

                ' Version 3 stores the endianness and implies PC; version 4 stores the platform
                ' and derives the endianness from it; version 2 and any later version store
                ' neither field.
                If _fileVersion = 3 Then

                    _endianness = reader.ReadInt32(IODataType.Any)
                    _platform = Platforms.PC

                ElseIf _fileVersion = 4 Then

                    _platform = reader.ReadInt32(IODataType.Any)
                    _endianness = PlatformFeatures.GetEndianness(_platform)

                Else

                    _endianness = IO.Endianness.LittleEndian
                    _platform = Platforms.PC

                End If

                ' The rebuilt profile always gets LZO compression, because the file records no
                ' compression type.
                _profile = New PackageProfile(_packageVersion,
                                              _licenseeVersion,
                                              _platform,
                                              Compressions.CompressionFlag.LZO)

                _localOffsetRecords = New TArray(Of LocalOffsetRecord)()
                ' The three arrays are read with a Nothing profile, in the same order Write emits
                ' them; elements such as NameEntryExport pass that Nothing on to their FString
                ' reads.
                _localOffsetRecords.Read(reader, Nothing)

                _nameEntries = New TArray(Of NameEntryExport)()
                _nameEntries.Read(reader, Nothing)

                _objectReferences = New TArray(Of ObjectReferenceEntryExport)()
                _objectReferences.Read(reader, Nothing)

                Dim objClassFStr = New FString()
                objClassFStr.Read(reader, True)

                _objectClassName = objClassFStr.ToString()

                ' The class name is followed by an Int32 byte count and then exactly that many
                ' bytes of serialized data.
                Dim serializedDataSize = reader.ReadInt32(IODataType.Any)

                _serializeData = reader.ReadBytes(serializedDataSize)

            End Using

        End Sub

        Public Sub Write() Implements IObjectBinaryDataExport.Write

            ' FileMode.Create truncates an existing file, so a shorter export leaves no stale
            ' trailing bytes.
            Using fs = New System.IO.FileStream(_filePath, System.IO.FileMode.Create)

                ' Must mirror Read field for field: tag, three version ints, the optional platform
                ' or endianness int, the three arrays, the class name, then the length-prefixed
                ' bytes.
                Using writer = New UUncompressedBinaryWriter(fs, DataRange.FromSize(0, 0), Endianness.LittleEndian)

                    FString.CreateASCIISTring(UConstants.ObjectExportTag).Write(writer)

                    writer.WriteInt32(_fileVersion)
                    writer.WriteInt32(_packageVersion)
                    writer.WriteInt32(_licenseeVersion)

                    ' Emits the same optional field that Read expects for this version; version 2
                    ' and other versions write nothing here.
                    If _fileVersion = 4 Then

                        writer.WriteInt32(_platform)

                    ElseIf _fileVersion = 3 Then

                        writer.WriteInt32(_endianness)

                    End If

                    _localOffsetRecords.Write(writer, Nothing)
                    _nameEntries.Write(writer, Nothing)
                    _objectReferences.Write(writer, Nothing)

                    FString.CreateASCIISTring(_objectClassName).Write(writer)
                    ' A Nothing data array throws here; an empty array writes a count of 0 and no
                    ' bytes.
                    writer.WriteInt32(_serializeData.Length)
                    writer.WriteBytes(_serializeData)

                End Using

            End Using

        End Sub

    End Class
End Namespace
