' Decodes and re-encodes the serialized tail of a material instance constant export, which follows
' the base object data, and reports the texture references and parameter names found in it. A
' plain Read decodes only the base data. EnsureDataLoaded re-reads the export from its serialized
' offset with loadData set, and it runs the first time texture references or name adapters are
' requested. ReadWithLoadMode sets the _isDataLoaded and _hasExtraData flags, and the size,
' reference, name-index and write paths all branch on them. WriteData emits the blocks in the same
' order ReadWithLoadMode reads them, so the two must change together.
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Materials
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials
    Public Class MaterialInstanceConstantAdapter
        Inherits ObjectAdapter
        Implements IMaterialInstanceConstantAdapter

        ''' <summary>
        ''' Set once a loadData pass has run, even when the tail was empty. After that, reads skip
        ''' the tail by its calculated size instead of decoding it again.
        ''' </summary>
        Private _isDataLoaded As Boolean
        ''' <summary>
        ''' True only when bytes remained after the base data at load time. It controls whether the
        ''' fixed-layout blocks are written and counted in size calculations.
        ''' </summary>
        Private _hasExtraData As Boolean
        ''' <summary>
        ''' Eight Int32 values read before the texture array. Their meaning is not interpreted here.
        ''' </summary>
        Private _unknownInt1 As IEnumerable(Of Integer)
        Private _referencedTextures As TArray(Of UObjectReference)
        ''' <summary>
        ''' Six Int32 values read between the texture array and the first parameter array.
        ''' </summary>
        Private _unknownInt2 As IEnumerable(Of Integer)
        Private _parameters1 As TArray(Of FMaterialInstanceConstantParameter1)
        ''' <summary>
        ''' Five Int32 values read between the first and second parameter arrays.
        ''' </summary>
        Private _unknownInt3 As IEnumerable(Of Integer)
        Private _parameters2 As TArray(Of FMaterialInstanceConstantParameter2)
        Private _parameters3 As TArray(Of FMaterialInstanceConstantParameter3)
        Private _parameters4 As TArray(Of FMaterialInstanceConstantParameter4)
        ''' <summary>
        ''' Bytes after the fourth parameter array up to _endOffset, kept verbatim. It is an empty
        ''' array when nothing follows, and Nothing when the tail was never decoded or had no bytes.
        ''' </summary>
        Private _extraData As Byte()
        Private _textureReferences As IEnumerable(Of IObjectReferenceAdapter)
        Private _nameAdapters As IEnumerable(Of INameAdapter)

        Public Sub New(
                 package As IPackageAdapter,
                 adapterFactory As IAdapterFactory,
                 objectDescriptor As IObjectDescriptor,
                 value As IObjectExportAdapter
             )
            MyBase.New(package, adapterFactory, objectDescriptor, value)
        End Sub

        ''' <summary>
        ''' Until the tail is decoded this falls back to the base value; after decoding it reports
        ''' the length of the raw trailing bytes.
        ''' </summary>
        Public Overrides ReadOnly Property ExtraDataSize As Long
            Get
                If _extraData Is Nothing Then
                    Return MyBase.ExtraDataSize
                Else
                    Return _extraData.Length
                End If
            End Get
        End Property

        ''' <summary>
        ''' Loads the tail on first call and caches the result. References are deduplicated by
        ''' Index, keeping the first entry for each index, so entries with indices 5, 3, 5 yield two
        ''' adapters.
        ''' </summary>
        Public Function GetUniqueTextureReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialBaseAdapter.GetUniqueTextureReferences
            If _textureReferences Is Nothing Then
                EnsureDataLoaded()

                If _referencedTextures Is Nothing Then
                    _textureReferences = Array.Empty(Of IObjectReferenceAdapter)()
                Else
                    Dim indices = _referencedTextures.Items _
                        .Select(Function(x) x.Index) _
                        .Distinct() _
                        .ToArray()
                    _textureReferences = indices.Select(Function(x As Integer) _adapterFactory.CreateObjectReferenceAdapter(_referencedTextures.Items.First(Function(y) y.Index = x))) _
                        .ToArray()
                End If
            End If

            Return _textureReferences
        End Function

        ''' <summary>
        ''' This does not trigger loading, so it checks nothing until the tail has been decoded. It
        ''' validates every entry, duplicates included.
        ''' </summary>
        Public Sub ValidateReferences() Implements IMaterialInstanceConstantAdapter.ValidateReferences
            If _referencedTextures IsNot Nothing Then
                For Each i In _referencedTextures.Items
                    _adapterFactory.CreateObjectReferenceAdapter(i).ValidateIsTexture()
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Adds the raw texture entries without deduplication. The tail is not loaded here, so
        ''' those entries appear only if an earlier call already decoded it.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim references = New List(Of UObjectReference)()

            references.AddRange(MyBase.GetObjectReferences(profile))

            If _referencedTextures IsNot Nothing Then
                references.AddRange(_referencedTextures.Items)
            End If

            Return references
        End Function

        ''' <summary>
        ''' Names come from parameter arrays 2 to 4 only; _parameters1 contributes none. As with
        ''' references, the tail must already be decoded for them to appear.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim indices = New List(Of UNameIndex)()

            indices.AddRange(MyBase.GetNameIndices(profile))

            If _parameters2 IsNot Nothing Then
                indices.AddRange(_parameters2.Items.Select(Function(x) x.Name).ToArray())
            End If

            If _parameters3 IsNot Nothing Then
                indices.AddRange(_parameters3.Items.Select(Function(x) x.Name).ToArray())
            End If

            If _parameters4 IsNot Nothing Then
                indices.AddRange(_parameters4.Items.Select(Function(x) x.Name).ToArray())
            End If

            Return indices
        End Function

        ''' <summary>
        ''' Cached after the first call. Adapters are concatenated in array order 2, 3, 4, and each
        ''' missing array is skipped.
        ''' </summary>
        Public Function GetNameAdapters() As IEnumerable(Of INameAdapter) Implements IMaterialInstanceConstantAdapter.GetNameAdapters
            If _nameAdapters Is Nothing Then
                EnsureDataLoaded()

                _nameAdapters = Array.Empty(Of INameAdapter)()

                If _parameters2 IsNot Nothing Then
                    _nameAdapters = _nameAdapters.Concat(_parameters2.Items.Select(Function(x) _adapterFactory.CreateNameAdapter(x.Name)).ToArray())
                End If

                If _parameters3 IsNot Nothing Then
                    _nameAdapters = _nameAdapters.Concat(_parameters3.Items.Select(Function(x) _adapterFactory.CreateNameAdapter(x.Name)).ToArray())
                End If

                If _parameters4 IsNot Nothing Then
                    _nameAdapters = _nameAdapters.Concat(_parameters4.Items.Select(Function(x) _adapterFactory.CreateNameAdapter(x.Name)).ToArray())
                End If
            End If

            Return _nameAdapters
        End Function

        ''' <summary>
        ''' Resets the caches and both flags so the next texture or name request triggers a fresh
        ''' decode, and sizes fall back to the base values.
        ''' </summary>
        Public Overrides Sub ClearData()
            MyBase.ClearData()

            _extraData = Nothing
            _hasExtraData = False
            _nameAdapters = Nothing
            _textureReferences = Nothing
            _isDataLoaded = False
        End Sub

        ''' <summary>
        ''' The default read leaves the tail undecoded.
        ''' </summary>
        Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
            Read(reader, profile, loadData:=False)
        End Sub

        ''' <summary>
        ''' The start and end positions are captured around the read and passed to EndRead.
        ''' </summary>
        Public Overloads Sub Read(reader As IUBinaryReader, profile As IPackageProfile, loadData As Boolean)
            Dim startPosition = reader.Position

            ReadWithLoadMode(reader, profile, loadData)

            EndRead(startPosition, reader.Position, profile)
        End Sub

        ''' <summary>
        ''' The tail adds zero until it has been decoded, so before loading this equals the base
        ''' size.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) +
                GetCalculatedDataSize(profile)
        End Function

        ''' <summary>
        ''' Exposes the verbatim trailing bytes to the base class.
        ''' </summary>
        Protected Overrides ReadOnly Property UnsupportedData As Byte()
            Get
                Return _extraData
            End Get
        End Property

        ''' <summary>
        ''' Forces the tail to be decoded.
        ''' </summary>
        Protected Overrides Sub ReadAllData(reader As IUBinaryReader, profile As IPackageProfile)
            ReadWithLoadMode(reader, profile, loadData:=True)
        End Sub

        ''' <summary>
        ''' The tail is counted only when loaded, which matches what ReadWithLoadMode consumes: a
        ''' seek or a full decode when loaded, nothing otherwise.
        ''' </summary>
        Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Long
            Dim size = MyBase.GetCalculatedLocalDataSize(profile)

            If _isDataLoaded Then
                size += GetCalculatedDataSize(profile)
            End If

            Return size
        End Function

        ''' <summary>
        ''' Imported objects read nothing here. Base data is always read first, and the tail is then
        ''' skipped, decoded or left unread depending on the state and the loadData flag.
        ''' </summary>
        Protected Sub ReadWithLoadMode(reader As IUBinaryReader, profile As IPackageProfile, loadData As Boolean)
            If Not _isImported Then
                MyBase.ReadData(reader, profile)

                ' Seeking by the calculated size leaves the reader where a full decode would. This
                ' relies on the stored fields still describing the stream's bytes.
                If _isDataLoaded Then
                    reader.Seek(GetCalculatedDataSize(profile), SeekOrigin.Current)

                    Return
                End If

                If loadData Then
                    ' The profile check happens before any tail bytes are consumed.
                    If Not profile.MaterialInstanceConstant.IsSupported Then
                        Throw New NotSupportedException(profile.MaterialInstanceConstant.UnsupportedProfileMessage)
                    End If

                    ' The remaining size runs from the current position to _endOffset. If it is
                    ' zero or less, no blocks are read, _hasExtraData stays False and _extraData
                    ' stays Nothing.
                    Dim remaining = DataRange.FromOffsets(reader.Position, _endOffset)

                    If remaining.Size > 0 Then
                        _hasExtraData = True

                        _unknownInt1 = Array.Empty(Of Integer)()

                        ' Append with ToArray rebuilds the array on each pass. The result is eight
                        ' values, which is 32 bytes.
                        For i = 0 To 7
                            _unknownInt1 = _unknownInt1.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                        Next i

                        _referencedTextures = New TArray(Of UObjectReference)()
                        _referencedTextures.Read(reader, profile)

                        _unknownInt2 = Array.Empty(Of Integer)()

                        For i = 0 To 5
                            _unknownInt2 = _unknownInt2.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                        Next i

                        _parameters1 = New TArray(Of FMaterialInstanceConstantParameter1)()
                        _parameters1.Read(reader, profile)

                        _unknownInt3 = Array.Empty(Of Integer)()

                        For i = 0 To 4
                            _unknownInt3 = _unknownInt3.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                        Next i

                        _parameters2 = New TArray(Of FMaterialInstanceConstantParameter2)()
                        _parameters2.Read(reader, profile)

                        _parameters3 = New TArray(Of FMaterialInstanceConstantParameter3)()
                        _parameters3.Read(reader, profile)

                        _parameters4 = New TArray(Of FMaterialInstanceConstantParameter4)()
                        _parameters4.Read(reader, profile)

                        ' Anything after the parameter arrays is kept raw so a write reproduces
                        ' it. For example, position 180 with end offset 200 stores 20 bytes.
                        Dim rest = DataRange.FromOffsets(reader.Position, _endOffset)

                        If rest.Size > 0 Then
                            _extraData = reader.ReadBytes(rest.Size)
                        Else
                            _extraData = Array.Empty(Of Byte)()
                        End If
                    End If

                    ' Set even when no tail existed, so later reads seek by zero instead of
                    ' retrying.
                    _isDataLoaded = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes the properties, then the blocks in read order, then the raw bytes. Any change to
        ''' this order breaks round-tripping with ReadWithLoadMode.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.MaterialInstanceConstant.IsSupported Then
                Throw New NotSupportedException(profile.MaterialInstanceConstant.UnsupportedProfileMessage)
            End If

            WriteProperties(writer, profile)

            If _hasExtraData Then
                _unknownInt1.ToList().ForEach(Sub(x) writer.WriteInt32(x))
                _referencedTextures.Write(writer, profile)
                _unknownInt2.ToList().ForEach(Sub(x) writer.WriteInt32(x))
                _parameters1.Write(writer, profile)
                _unknownInt3.ToList().ForEach(Sub(x) writer.WriteInt32(x))
                _parameters2.Write(writer, profile)
                _parameters3.Write(writer, profile)
                _parameters4.Write(writer, profile)
            End If

            If _extraData IsNot Nothing Then
                writer.WriteBytes(_extraData)
            End If
        End Sub

        ''' <summary>
        ''' Opens a reader at the export's serialized data offset and runs the full Read, so the
        ''' base data is parsed again before the tail is decoded.
        ''' </summary>
        Private Sub EnsureDataLoaded()
            If Not _isDataLoaded Then
                Using reader = _package.CreateReader(_value.SerializedData.Offset)
                    Read(reader, _package.Profile, loadData:=True)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Each fixed integer counts 4 bytes, so the 8 + 6 + 5 integers add 76 bytes, plus the
        ''' sizes of the arrays and the raw bytes. The result is zero until the tail is loaded.
        ''' </summary>
        Private Function GetCalculatedDataSize(profile As IPackageProfile) As Long
            Dim size As Long = 0

            If _isDataLoaded Then
                If _hasExtraData Then
                    size += _unknownInt1.Count * 4

                    size += _referencedTextures.GetCalculatedLocalDataSize(profile)

                    size += _unknownInt2.Count * 4

                    size += _parameters1.GetCalculatedLocalDataSize(profile)

                    size += _unknownInt3.Count * 4

                    size += _parameters2.GetCalculatedLocalDataSize(profile)

                    size += _parameters3.GetCalculatedLocalDataSize(profile)

                    size += _parameters4.GetCalculatedLocalDataSize(profile)
                End If

                If _extraData IsNot Nothing Then
                    size += _extraData.Length
                End If
            End If

            Return size
        End Function
    End Class
End Namespace
