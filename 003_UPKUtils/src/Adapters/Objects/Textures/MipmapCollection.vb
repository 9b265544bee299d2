' Reads, holds and writes a texture's mipmap list, starting from the 32-bit mip count and
' following with each mip record. Mips can be read incrementally: the count first, then just the
' first used mip, then the rest, with each pass re-reading the mips already held so the reader
' stays aligned. Two lists are kept, every mip read so far and the "used" subset that excludes
' empty mips unless the profile says zero-size storage is unknown. A storage classification is
' derived from the used mips and cached until ClearData resets it. Offset and size operations
' require all mips to be loaded, and Update either rewrites pixel bytes in place or rebuilds the
' mip list.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles
Imports Microsoft.VisualBasic.CompilerServices

Namespace Adapters.Objects.Textures
    Public Class MipmapCollection
        Inherits FileDataBase

        Private ReadOnly _externalDataResolver As IExternalDataResolver
        Private ReadOnly _package As IPackageAdapter

        Private _id As String

        ''' <summary>
        ''' Used mips: non-empty ones, or every mip when the profile has HasUnknownZeroSizeStorage.
        ''' </summary>
        Private _mips As New List(Of IMipmapAdapter)
        ''' <summary>
        ''' Every mip read so far, in file order; may be shorter than _mipCount after a FirstUsed
        ''' read.
        ''' </summary>
        Private _allmips As New List(Of IMipmapAdapter)
        ''' <summary>
        ''' -1 means the count has not been read yet; a negative count read from the file also stays
        ''' here.
        ''' </summary>
        Private _mipCount As Integer = -1
        Private _storageType As StorageType

        Public Sub New(ByVal id As String, package As IPackageAdapter, externalDataResolver As IExternalDataResolver)

            If package Is Nothing Then
                Throw New ArgumentNullException("package")
            End If
            If externalDataResolver Is Nothing Then
                Throw New ArgumentNullException("externalDataResolver")
            End If

            _package = package
            _externalDataResolver = externalDataResolver

            _id = id
        End Sub

        Public ReadOnly Property StorageType As StorageType
            Get
                ' Worked out once and cached; Undetermined means not yet decided. Reading it before any
                ' mip is loaded caches EmptyMipmaps, because All over an empty list is True.
                If _storageType = StorageType.Undetermined Then
                    ' Precedence: no mips, then all empty and local, then per-type checks; e.g.
                    ' one empty mip and one supported TFC-backed mip on a profile without a PSF
                    ' table gives TFC.
                    If _mipCount = 0 Then
                        _storageType = StorageType.NoMipmaps
                    ElseIf _mips.All(Function(x) x.IsEmpty AndAlso x.StorageType <> BulkDataStorageType.ExternalFile) Then
                        _storageType = StorageType.EmptyMipmaps
                    Else
                        ' Requires at least one supported-size used mip; otherwise the texture is
                        ' classed as MipmapErrors.
                        If _mipCount >= 0 AndAlso _mips.Any(Function(x) x.IsSupportedSize) Then
                            If _package.Profile.FTexture2DMipMap.HasUnknownZeroSizeStorage AndAlso _mips.Any(Function(x) x.IsEmpty) Then
                                _storageType = StorageType.EmptyMipmaps
                            ElseIf _mips.Any(Function(x) x.StorageType = BulkDataStorageType.ExternalFile) Then
                                If _package.Profile.Summary.HasPSFTable Then
                                    _storageType = StorageType.PSF
                                Else
                                    _storageType = StorageType.TFC
                                End If
                            ElseIf _mips.Any(Function(x) x.StorageType = BulkDataStorageType.LocalSeparateData) Then
                                _storageType = StorageType.LocalSeparateData
                            ElseIf _mips.Any(Function(x) x.StorageType <> BulkDataStorageType.ExternalFile AndAlso x.CompressionFlag <> CompressionFlag.None) Then
                                _storageType = StorageType.LocalCompressedData
                            Else
                                _storageType = StorageType.Local
                            End If
                        Else
                            _storageType = StorageType.MipmapErrors
                        End If
                    End If

                End If

                Return _storageType
            End Get
        End Property

        Public ReadOnly Property MipCount As Integer
            Get
                Return _mipCount
            End Get
        End Property

        Public ReadOnly Property IsSingleUsedMip As Boolean
            Get
                ' True when reading is complete and exactly one mip survived the used-mip filter.
                Return AreAllMipsLoaded AndAlso _mips.Count = 1
            End Get
        End Property

        Public ReadOnly Property AreAllMipsLoaded As Boolean
            Get
                Return _allmips.Count = _mipCount
            End Get
        End Property

        Public ReadOnly Property AllMips As IEnumerable(Of IMipmapStorage)
            Get
                Return _allmips
            End Get
        End Property

        Public ReadOnly Property UsesTFC As Boolean
            Get
                Return _allmips.Any(Function(x) x.UsesTFC)
            End Get
        End Property

        ''' <summary>
        ''' Tells callers whether another Read is needed for the mode: None needs only the count,
        ''' FirstUsed needs one used mip, AllUsed and All need every mip.
        ''' </summary>
        Public Function MustLoad(loadMode As MipLoadMode) As Boolean
            Select Case loadMode
                Case MipLoadMode.None
                    Return _mipCount < 0
                Case MipLoadMode.FirstUsed
                    Return _mips.Count = 0
                Case MipLoadMode.AllUsed, MipLoadMode.All
                    Return _allmips.Count <> _mipCount
                Case Else
                    Throw New NotImplementedException($"Mip load mode {loadMode} not implemented")
            End Select
        End Function

        ''' <summary>
        ''' Collects records from every mip in order; throws if a FirstUsed read left mips unread.
        ''' </summary>
        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            If Not AreAllMipsLoaded Then
                Throw New InvalidOperationException($"Texture must be loaded before getting local offset records")

            End If

            Dim records As New List(Of ILocalOffsetRecord)
            For Each record In _allmips
                records.AddRange(record.GetLocalOffsetRecords(profile))
            Next

            Return records
        End Function

        Public Sub UpdateLocalOffsets(increment As Long, minOffset As Long?)
            If Not AreAllMipsLoaded Then
                Throw New InvalidOperationException($"Texture must be loaded before shifting offsets")

            End If

            For Each record In _allmips
                record.UpdateLocalOffsets(increment, minOffset)
            Next
        End Sub

        Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
            If Not AreAllMipsLoaded Then
                Throw New InvalidOperationException($"Texture must be loaded before shifting offsets")
            End If

            For Each record In _allmips
                record.ShiftLocalOffsets(increment, profile)
            Next

        End Sub

        ''' <summary>
        ''' afterHeaderOffset points at the mip count, so the first mip starts 4 bytes later.
        ''' </summary>
        Public Sub Update(textureEntry As TexturePacks.ITextureUpdateData, afterHeaderOffset As Long)

            Dim afterMipOffsetCount = afterHeaderOffset + 4 'Skip mip count

            Dim newMips = textureEntry.GetMips(afterMipOffsetCount, _package.Profile)

            ' For local separate and PSF storage, only the pixel bytes are replaced: used mip i
            ' receives new mip i's disk data and the mip list and count stay as they are, so
            ' newMips needs at least as many entries as _mips.
            If StorageType = StorageType.LocalSeparateData OrElse StorageType = StorageType.PSF Then
                For i As Integer = 0 To _mips.Count - 1
                    Dim mip = _mips(i)
                    Dim newMip = newMips(i)

                    mip.WriteImageDiskData(newMip.ByteBulkData.DiskData)
                Next

                Exit Sub
            End If

            ' Other storage types rebuild the adapters, chaining each to the previous one so
            ' XBox360 submip lookups keep working.
            _mipCount = textureEntry.MipCount

            Dim newMipList As New List(Of IMipmapAdapter)
            Dim previousMip As IMipmapAdapter = Nothing
            For Each x In newMips
                Dim newMip = New MipmapAdapter(x, previousMip, _package, _externalDataResolver)
                newMipList.Add(newMip)
                previousMip = newMip
            Next

            ClearMips()
            AddMips(newMipList)

        End Sub

        ''' <summary>
        ''' The selector picks from all mips; the result is that mip's position in _allmips, or
        ''' defaultValue when the selector returns Nothing.
        ''' </summary>
        Public Function GetMipIndex(ByVal selector As Func(Of IEnumerable(Of IMipmapAdapter), IMipmapAdapter), defaultValue As Integer) As Integer
            Dim mip = selector(_allmips)

            If mip Is Nothing Then
                Return defaultValue
            End If

            Return _allmips.IndexOf(mip)
        End Function

        ''' <summary>
        ''' Only All returns every mip; FirstUsed and AllUsed both return the used-mip list.
        ''' </summary>
        Public Function GetMips(ByVal loadMode As MipLoadMode) As IEnumerable(Of IMipmapAdapter)
            If loadMode = MipLoadMode.All Then
                Return _allmips
            End If

            Return _mips
        End Function

        Public Sub Print()
            For i As Integer = 0 To _allmips.Count - 1
                Dim mip = _allmips(i)

                mip.Print($"Mip {i}: {mip.GetCalculatedLocalDataSize(_package.Profile)}B - ")
            Next
        End Sub

        ''' <summary>
        ''' 4 bytes for the count plus each mip's own size, measured with the package's profile; 0
        ''' before the collection is loaded.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim rv As Long = 0
            If IsLoaded Then
                rv += 4 '_mipCount

                rv += _allmips.Sum(Function(x) x.GetCalculatedLocalDataSize(_package.Profile))
            End If

            Return rv
        End Function

        ''' <summary>
        ''' Uses MipLoadMode.None, so a first read consumes only the mip count and creates no mips.
        ''' </summary>
        Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
            Read(reader, MipLoadMode.None, AccessMode.ReadOnly, True)
        End Sub

        Public Overloads Sub Read(reader As IUBinaryReader, loadMode As MipLoadMode, dataLoadMode As AccessMode, throwMipmapErrors As Boolean)
            ' Start and end positions go to EndRead so the base class records the range just
            ' consumed.
            Dim beforeOffset = reader.Position
            ReadWithLoadMode(reader, loadMode, dataLoadMode, throwMipmapErrors)
            EndRead(beforeOffset, reader.Position, _package.Profile)
        End Sub

        Public Sub ClearImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean)
            _allmips.ForEach(Sub(x) x.ClearImageData(resolver, throwErrors))
        End Sub

        Public Overrides Sub ClearData()
            MyBase.ClearData()
            ClearMips()
            ' Resetting to Undetermined forces the StorageType property to reclassify after the
            ' next read.
            _storageType = StorageType.Undetermined
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(_mipCount)

            For Each mip In _allmips
                mip.Write(writer, _package.Profile)
            Next
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ReadWithLoadMode(reader, MipLoadMode.None, AccessMode.ReadOnly, True)
        End Sub

        Private Sub ReadWithLoadMode(reader As IUBinaryReader, loadMode As MipLoadMode, dataLoadMode As AccessMode, throwMipmapErrors As Boolean)

            ' On later passes the count is already known, so its 4 bytes are skipped to reach the
            ' first mip.
            If IsLoaded Then
                reader.Seek(4, System.IO.SeekOrigin.Current) 'Already loaded but we skip the loaded mipcount
            Else
                _mipCount = reader.ReadInt32(IO.IODataType.Any)

                If _mipCount < 0 Then
                    ' With throwMipmapErrors off, a negative count is kept and the mip loop below
                    ' is skipped.
                    If throwMipmapErrors Then
                        Throw New InvalidOperationException($"Texture2D: Invalid mipmap count {MipCount}")
                    End If
                End If
            End If

            Dim mode = FByteBulkDataLoadMode.HeaderOnly
            Dim isImporting As Boolean = False
            ' Import reads each mip's local data along with its header and marks the adapters as
            ' importing; otherwise only headers are read.
            If dataLoadMode = AccessMode.Import Then
                isImporting = True
                mode = FByteBulkDataLoadMode.HeaderWithLocalData
            End If

            ' None re-reads only mips already held, creating no new ones.
            If loadMode = MipLoadMode.None Then
                _allmips.ToList.ForEach(Sub(x)
                                            x.Read(reader, mode, isImporting)
                                        End Sub)
            Else
                If _mipCount < 0 Then
                    Exit Sub
                End If

                'load all mips
                Dim count = _allmips.Count()
                ' Mips already held are read again in order so the reader reaches the first unread
                ' mip.
                For i As Integer = 0 To count - 1
                    _allmips(i).Read(reader, mode, isImporting)
                Next

                Dim previousMip = _allmips.LastOrDefault()

                ' Creates the remaining mips; e.g. with a count of 5 and two held, this reads mips
                ' 2 to 4.
                For i As Integer = count To _mipCount - 1
                    Dim x As New FTexture2DMipMap()

                    Dim nx = New MipmapAdapter(x, previousMip, _package, _externalDataResolver)
                    nx.Read(reader, mode, isImporting)
                    AddMip(nx)
                    previousMip = nx

                    ' FirstUsed stops right after the first non-empty mip, leaving later mips for
                    ' a later call.
                    If loadMode = MipLoadMode.FirstUsed AndAlso Not x.IsEmpty Then
                        Exit For
                    End If
                Next

                PrintMipMaps("Mips", _mips)
            End If
        End Sub

        Private Sub AddMips(mips As IEnumerable(Of IMipmapAdapter))
            For Each mip In mips
                AddMip(mip)
            Next
        End Sub

        Private Sub AddMip(mip As IMipmapAdapter)
            _allmips.Add(mip)

            ' Keeps the used-mip list in step with _allmips as each mip is added.
            If Not mip.IsEmpty OrElse _package.Profile.FTexture2DMipMap.HasUnknownZeroSizeStorage Then
                _mips.Add(mip)
            End If
        End Sub

        Private Sub ClearMips()
            _allmips.Clear()
            _mips.Clear()
        End Sub

        Private Sub PrintMipMaps(name As String, mips As IEnumerable(Of IMipmapAdapter))

            If Debug.CurrentDebugLevel.Value = Debug.DebugLevel.Verbose Then
                For i As Integer = 0 To mips.Count - 1
                    Dim mip = mips(i)
                Next
            End If

        End Sub

    End Class

End Namespace
