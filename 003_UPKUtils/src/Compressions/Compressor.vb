' Maps package compression flags to codecs, guesses a codec from a block's raw bytes, and
' compresses, decompresses and splits data blocks. CompressionFlags turns a header flag into a
' CompressionFlag through per-game overrides, or sniffs one from a block's first bytes, and its
' Validate guards both Compressor entry points. Compressor sends each flag to its codec library.
' Compress and Decompress share one rule: under a profile whose compressed chunk header sets
' IsEqualSizeUncompressedData, a block whose stored size equals its uncompressed size is raw data.
' SplitUncompressedData cuts a buffer into blocks before compression.
Imports System.IO
Imports UPK.Utils.Compressions
Imports lzo.net
Imports IronCompress
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles
Imports System.IO.Compression
Imports UPK.Utils.IO

Namespace Compressions
    Public Class CompressionFlags

        ''' <summary>
        ''' Flags that Validate accepts; any flag outside this set makes Compress and Decompress
        ''' throw NotSupportedException before a codec is chosen.
        ''' </summary>
        Private Shared _SupportedCompressionFlags As IEnumerable(Of CompressionFlag) = {CompressionFlag.None, CompressionFlag.LZO, CompressionFlag.ManagedLZO, CompressionFlag.LZX, CompressionFlag.ZLIB, CompressionFlag.Oodle, CompressionFlag.LZ4}

        ''' <summary>
        ''' Flags whose integer values GetCompressionFlag accepts unchanged once no game override
        ''' has matched.
        ''' </summary>
        Private Shared _AllStandardCompressionFlags As IEnumerable(Of CompressionFlag) = {CompressionFlag.None, CompressionFlag.LZO, CompressionFlag.ManagedLZO, CompressionFlag.LZX, CompressionFlag.ZLIB, CompressionFlag.Oodle, CompressionFlag.LZ4}

        Public Shared ReadOnly Property SupportedCompressionFlags As IEnumerable(Of CompressionFlag)
            Get
                Return _SupportedCompressionFlags
            End Get
        End Property

        Public Shared ReadOnly Property AllStandardCompressionFlags As IEnumerable(Of CompressionFlag)
            Get
                Return _AllStandardCompressionFlags
            End Get
        End Property

        ''' <summary>
        ''' Resolves a raw package flag for the profile's game. Game cases come first and return
        ''' only when both platform and value match; otherwise control falls through to the standard
        ''' check, where the integer must equal a member of AllStandardCompressionFlags or
        ''' InvalidOperationException is thrown. Example: MortalKombat11 on Switch with 16 gives
        ''' Oodle, while 32 or 64 give Oodle on any platform. The profile and its Id must not be
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetCompressionFlag(packageFlag As Integer, profile As IPackageProfile) As CompressionFlag
            Dim result As CompressionFlag

            Select Case profile.Id.GameId
                Case GameId.GoWU_V835_L56
                    If packageFlag = 4 OrElse packageFlag = 32 Then
                        Return CompressionFlag.LZ4
                    End If
                Case GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171, GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
                    If packageFlag = 1024 Then
                        Return CompressionFlag.Oodle
                    End If
                Case GameId.Injustice2_V732_L157
                    If packageFlag = 4 Then
                        Return CompressionFlag.Oodle
                    End If
                Case GameId.MortalKombat11_v769L157
                    ' Switch adds value 16 to the 32 and 64 below; a value matching neither falls
                    ' through to the standard check.
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 16 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                    If packageFlag = 32 OrElse packageFlag = 64 Then
                        Return CompressionFlag.Oodle
                    End If
                Case GameId.Borderlands2_V832_L46
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 16 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                Case GameId.BorderlandsTheHandSomeCollection_V884_L46
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 1 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                Case GameId.Bioshock3_V727_L78
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 8 Then
                            Return CompressionFlag.LZ4
                        End If
                    End If
                Case GameId.Outlast_V868_L3, GameId.Outlast2_V882_L200, GameId.Outlast2_V882_L66
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 8 Then
                            Return CompressionFlag.LZ4
                        End If
                    End If
                Case GameId.XCom2_V846_L108
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 8 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                Case GameId.XCom2WarOfTheChosen_V845_L120
                    If profile.Id.Platform = Platforms.PC Then
                        If packageFlag = 8 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                Case GameId.Borderlands_V595_L58
                    If profile.Id.Platform = Platforms.Switch Then
                        If packageFlag = 13 OrElse packageFlag = 15 Then
                            Return CompressionFlag.Oodle
                        End If
                    End If
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    If profile.Id.Platform = Platforms.PS4 Then
                        Select Case packageFlag
                            Case 8
                                Return CompressionFlag.LZ4
                        End Select
                    End If
            End Select

            ' Each enum member is cast to its integer so the raw value can be matched directly; a
            ' value that no override claimed and no member carries stops here.
            If AllStandardCompressionFlags.Select(Function(x) CInt(x)).Contains(packageFlag) Then
                result = CType(packageFlag, CompressionFlag)
            Else
                Throw New InvalidOperationException($"Invalid value for compression flags: {packageFlag}")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Guesses the codec of one block from its content. compressedData needs at least two
        ''' bytes, or the indexing throws. Byte-pattern checks run first; anything else gets an
        ''' endianness default that a trial ManagedLZO decode may replace.
        ''' </summary>
        Public Shared Function DetectCompressionMethod(compressedData As Byte(), uncompressedSize As Integer, endianness As Endianness) As CompressionFlag
            Dim result As CompressionFlag = CompressionFlag.None

            ' Check for ZLIB and Oodle
            Dim firstByte = compressedData(0)
            Dim secondByte = compressedData(1)
            ' 0x78 followed by 0x9C or 0xDA is a zlib stream header.
            If firstByte = &H78 AndAlso (secondByte = &H9C OrElse secondByte = &HDA) Then
                Return CompressionFlag.ZLIB
            ElseIf (firstByte = &H8C OrElse firstByte = &HCC) AndAlso (secondByte = 5 OrElse secondByte = 6 OrElse secondByte = 10 OrElse secondByte = 11 OrElse secondByte = 12) Then
                Return CompressionFlag.Oodle
            Else
                ' Default when LZO is not confirmed: LZ4 for little-endian packages, LZX
                ' otherwise.
                If endianness = Endianness.LittleEndian Then
                    result = CompressionFlag.LZ4
                Else
                    result = CompressionFlag.LZX
                End If
                Try
                    ' The trial decode passes no profile, so the equal-size shortcut in Decompress
                    ' is skipped and the data is really decoded; any exception it raises is
                    ' swallowed by the empty Catch, leaving the endianness default.
                    Dim decompressedData = Compressor.Decompress(CompressionFlag.ManagedLZO, compressedData, uncompressedSize, Nothing)
                    If decompressedData.Length = uncompressedSize Then
                        ' LZO is claimed only when the output has exactly the expected length and
                        ' its first four bytes, read as a UInt32, equal one of the package
                        ' signatures, so this test fits blocks that begin a package.
                        Dim packageSignature = BitConverter.ToUInt32(decompressedData.Take(4).ToArray)
                        If packageSignature = UConstants.LittleEndianPackageSignature OrElse packageSignature = UConstants.BigEndianPackageSignature Then
                            Return CompressionFlag.LZO
                        End If
                    End If
                Catch
                End Try
            End If
            Return result
        End Function

        ''' <summary>
        ''' Called first by Compress and Decompress so that unsupported flags fail before any codec
        ''' work.
        ''' </summary>
        Public Shared Sub Validate(value As CompressionFlag)
            If Not SupportedCompressionFlags.Contains(value) Then
                Throw New NotSupportedException($"Compression type {value} not supported")
            End If
        End Sub

    End Class

    Public Class Compressor

        ''' <summary>
        ''' Compresses one block with the codec for compressionFlag. NotImplementedException passes
        ''' through unchanged; any other failure is rethrown as InvalidOperationException carrying
        ''' the codec name and the original message. uncompressedData is ByRef but is not reassigned
        ''' here.
        ''' </summary>
        Public Shared Function Compress(compressionFlag As CompressionFlag, ByRef uncompressedData() As Byte, profile As IPackageProfile) As Byte()
            CompressionFlags.Validate(compressionFlag)

            Dim result() As Byte = {}
            Try
                If compressionFlag = CompressionFlag.LZO Then
                    Using uncompressedResult = New Iron().Compress(Codec.LZO, uncompressedData.AsSpan)
                        result = uncompressedResult.AsSpan.ToArray
                    End Using
                ElseIf compressionFlag = CompressionFlag.ZLIB Then
                    Using compressedStream As New MemoryStream
                        ' Z_DEFAULT_COMPRESSION selects zlib's default level; finish flushes the
                        ' rest of the deflate stream into compressedStream before its bytes are
                        ' copied out.
                        Using zos = New ComponentAce.Compression.Libs.zlib.ZOutputStream(compressedStream, ComponentAce.Compression.Libs.zlib.zlibConst.Z_DEFAULT_COMPRESSION)
                            Using uncompressedStream As New MemoryStream(uncompressedData)
                                uncompressedStream.CopyTo(zos)
                                zos.finish()
                                result = compressedStream.ToArray
                            End Using
                        End Using
                    End Using
                ElseIf compressionFlag = CompressionFlag.LZX Then
                    ' A new LZX context is made for each call and reset after use.
                    Dim xmemContext As New UPK.XMemCompress64.CompressionContext(UPK.XMemCompress64.XMEMCODEC_TYPE.XMEMCODEC_LZX)
                    result = xmemContext.Compress(uncompressedData)
                    xmemContext.Reset()
                ElseIf compressionFlag = CompressionFlag.LZ4 Then
                    Using uncompressedResult = New Iron().Compress(Codec.LZ4, uncompressedData.AsSpan)
                        result = uncompressedResult.AsSpan.ToArray
                    End Using
                ElseIf compressionFlag = CompressionFlag.Oodle Then
                    ' Oodle needs a profile here, since OodleVersion is read without a Nothing
                    ' check; a Selkie setting is compressed as Kraken.
                    Dim selectedVersion = profile.OodleVersion
                    If selectedVersion = OodleVersion.Selkie Then selectedVersion = OodleVersion.Kraken
                    result = UPK.Oodle.Ooodle.Compress(uncompressedData, selectedVersion)
                Else
                    Throw New NotImplementedException($"Compressor: Compression type {compressionFlag} not implemented")
                End If
            Catch ex As NotImplementedException
                Throw
            Catch ex As Exception
                Throw New InvalidOperationException($"Error during {compressionFlag} compression: {ex.Message}")
            End Try

            ' When compression saved nothing and the profile's header flag is set, the raw input
            ' is returned, so Decompress, seeing equal sizes under the same flag, hands it back as
            ' is. Example: 4096 bytes that compress to 4096 are stored raw. Without the flag the
            ' codec output is kept even at equal length.
            If result.Length = uncompressedData.Length AndAlso profile IsNot Nothing AndAlso profile.FCompressedChunkHeader.IsEqualSizeUncompressedData Then
                Return uncompressedData
            Else
                Return result
            End If
        End Function

        ''' <summary>
        ''' Decodes one block to uncompressedSize bytes. profile may be Nothing, as in
        ''' DetectCompressionMethod; then the equal-size shortcut is off and Oodle falls back to
        ''' Kraken. Errors are handled as in Compress, with sizes added to the message.
        ''' </summary>
        Public Shared Function Decompress(compressionFlag As CompressionFlag, ByRef compressedData() As Byte, uncompressedSize As Long, profile As IPackageProfile) As Byte()
            CompressionFlags.Validate(compressionFlag)

            ' Mirror of the end of Compress: equal stored and expected sizes mean the block was
            ' written raw, so it is returned without decoding.
            If compressedData.Length = uncompressedSize AndAlso profile IsNot Nothing AndAlso profile.FCompressedChunkHeader.IsEqualSizeUncompressedData Then
                Return compressedData
            Else
                Dim result() As Byte = {}
                Try
                    If compressionFlag = CompressionFlag.LZO Then
                        Using uncompressedResult = New Iron().Decompress(Codec.LZO, compressedData, uncompressedSize)
                            result = uncompressedResult.AsSpan.ToArray
                        End Using
                    ElseIf compressionFlag = CompressionFlag.ManagedLZO Then
                        ' The buffer is sized to uncompressedSize up front and filled until full or
                        ' the stream ends. If it ends early, the buffer is cut to the bytes read.
                        result = ByteArrays.Create(uncompressedSize)
                        Using compressedStream As New MemoryStream(compressedData)
                            Using zis = New LzoStream(compressedStream, CompressionMode.Decompress)
                                Dim totalRead As Integer = zis.ReadAtLeast(result, result.Length, False)
                                ' A count of 0 makes this ReDim to upper bound -1, which gives an
                                ' empty array.
                                If totalRead < uncompressedSize Then ReDim Preserve result(totalRead - 1)
                            End Using
                        End Using
                    ElseIf compressionFlag = CompressionFlag.ZLIB Then
                        Using decompressed As New MemoryStream()
                            ' ZOutputStream built without a level inflates, so the compressed
                            ' bytes are written through it and the decoded bytes collect in
                            ' decompressed; finish flushes the tail.
                            Using uncompressedStream As New ComponentAce.Compression.Libs.zlib.ZOutputStream(decompressed)
                                Using compressedStream As New MemoryStream(compressedData)
                                    compressedStream.CopyTo(uncompressedStream)
                                    uncompressedStream.finish()
                                    result = decompressed.ToArray
                                End Using
                            End Using
                        End Using
                    ElseIf compressionFlag = CompressionFlag.LZX Then
                        Dim xmemContext As New UPK.XMemCompress64.DecompressionContext(UPK.XMemCompress64.XMEMCODEC_TYPE.XMEMCODEC_LZX)
                        result = xmemContext.Decompress(compressedData, uncompressedSize)
                        xmemContext.Reset()
                    ElseIf compressionFlag = CompressionFlag.LZ4 Then
                        Using uncompressedResult = New Iron().Decompress(Codec.LZ4, compressedData, uncompressedSize)
                            result = uncompressedResult.AsSpan.ToArray
                        End Using
                    ElseIf compressionFlag = CompressionFlag.Oodle Then
                        ' Kraken is the default only for calls without a profile; unlike Compress,
                        ' a Selkie profile is passed on unchanged.
                        Dim selectedVersion = OodleVersion.Kraken
                        If profile IsNot Nothing Then
                            selectedVersion = profile.OodleVersion
                        End If
                        result = UPK.Oodle.Ooodle.Decompress(compressedData, uncompressedSize, selectedVersion)
                    Else
                        Throw New NotImplementedException($"Compressor: Compression type {compressionFlag} not implemented")
                    End If
                Catch ex As NotImplementedException
                    Throw
                Catch ex2 As Exception
                    Throw New InvalidOperationException($"Error during {compressionFlag} decompression: {ex2.Message}. Compressed size {compressedData.Length}, Uncompressed Size {result.Length}")
                End Try

                Return result
            End If
        End Function

        ''' <summary>
        ''' Cuts data into blocks of at most maxBlockSize bytes, with an optional different cap for
        ''' the first block. Empty input throws InvalidOperationException. Example: 10 bytes with
        ''' maxBlockSize 4 give 4, 4, 2; with firstBlockMaxSize 3 they give 3, 4, 3.
        ''' </summary>
        Public Shared Function SplitUncompressedData(uncompressedData() As Byte, maxBlockSize As Long, Optional firstBlockMaxSize As Long? = Nothing) As IEnumerable(Of Byte())
            Dim uncompressedSize = uncompressedData.Count
            If uncompressedSize = 0 Then
                Throw New InvalidOperationException("Cannot split uncompressed data with size = 0")
            End If
            ' Data that fits the first cap stays one block; when firstBlockMaxSize is given, that
            ' block may be larger than maxBlockSize. Example: 6 bytes, first cap 8, max 4 give a
            ' single 6-byte block.
            If firstBlockMaxSize Is Nothing AndAlso uncompressedSize <= maxBlockSize Then
                Return {uncompressedData}
            ElseIf firstBlockMaxSize IsNot Nothing AndAlso uncompressedSize <= CLng(firstBlockMaxSize) Then
                Return {uncompressedData}
            Else
                Dim uncompressedChunks = New List(Of Byte())

                If firstBlockMaxSize IsNot Nothing Then
                    Dim copySize = CInt(Math.Min(uncompressedSize, CLng(firstBlockMaxSize)))
                    uncompressedChunks.Add(uncompressedData.Take(copySize).ToArray)
                    ' Each cut copies the remainder into a new array and rebinds only the local
                    ' parameter, so the caller's array is not changed.
                    uncompressedData = uncompressedData.Skip(copySize).ToArray
                    uncompressedSize = uncompressedData.Count
                End If

                ' maxBlockSize must be above zero for this loop to advance and end.
                Do While uncompressedSize > 0
                    Dim copySize = CInt(Math.Min(uncompressedSize, maxBlockSize))
                    uncompressedChunks.Add(uncompressedData.Take(copySize).ToArray)
                    uncompressedData = uncompressedData.Skip(copySize).ToArray
                    uncompressedSize = uncompressedData.Count
                Loop
                Return uncompressedChunks
            End If
        End Function

    End Class
End Namespace
