' Reads the opening identity of a package: the signature followed by a file and licensee version
' pair whose order depends on byte order. ReadData also checks whether the whole file is wrapped
' in compressed chunks. If it is, ReadData reads the chunk header at the file start, decompresses
' the first chunk, and takes the signature and versions from the uncompressed bytes. The public
' properties set on that path carry the compression method, chunk header, version end offset and
' fully compressed state to the rest of the program. WriteData emits only the signature and the
' versions.
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public Class PackageId
    Inherits FileDataBase

#Region "Fields"
    Private ReadOnly _fileInfo As System.IO.FileInfo

    Public Signature As New Signature
    Public FileVersion As UInt16
    Public LicenseeVersion As UInt16

    Private _CompressionFlag As CompressionFlag
    Private _FullyCompressedHeader As FCompressedChunkHeader
    Private _FullyCompressedHeaderOffset As Long
    Private _IsFullyCompressed As Boolean
#End Region

#Region "Properties"
    Public Property CompressionFlag As CompressionFlag
        Get
            Return _CompressionFlag
        End Get
        Set(value As CompressionFlag)
            _CompressionFlag = value
        End Set
    End Property
    Public Property FullyCompressedHeader As FCompressedChunkHeader
        Get
            Return _FullyCompressedHeader
        End Get
        Set(value As FCompressedChunkHeader)
            _FullyCompressedHeader = value
        End Set
    End Property
    Public Property FullyCompressedHeaderOffset As Long
        Get
            Return _FullyCompressedHeaderOffset
        End Get
        Set(value As Long)
            _FullyCompressedHeaderOffset = value
        End Set
    End Property
    Public Property IsFullyCompressed As Boolean
        Get
            Return _IsFullyCompressed
        End Get
        Set(value As Boolean)
            _IsFullyCompressed = value
        End Set
    End Property
#End Region

    Public Sub New(fileInfo As System.IO.FileInfo, packageSignature As Signature)
        _fileInfo = fileInfo
        Me.Signature = packageSignature
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Dim currentEndianness = Me.Signature.Endianness

        ' Steps past the signature, whose value came in through the constructor, without reading
        ' it again.
        reader.Seek(Me.Signature.GetCalculatedLocalDataSize(Nothing), System.IO.SeekOrigin.Current)
        ReadVersion(reader, currentEndianness)
        ' Steps back four bytes and rereads the version pair as one unsigned integer, so it can be
        ' compared against known tags.
        reader.Seek(-4, System.IO.SeekOrigin.Current)
        Dim fileTag As UInt32 = reader.ReadUInt32
        ' The compressed path is taken when the tag is a listed fully compressed version while a
        ' file is attached, or when the tag equals the big-endian signature.
        If (_fileInfo IsNot Nothing AndAlso UConstants.FullyCompressedPackageVersions.Contains(fileTag)) OrElse
                fileTag = UConstants.BigEndianPackageSignature Then
            ' The chunk header begins at the very start of the file.
            reader.Seek(0, System.IO.SeekOrigin.Begin)

            Me.FullyCompressedHeader = New FCompressedChunkHeader()
            FullyCompressedHeader.Read(reader, Nothing)

            ' The first chunk is read only to detect the method and find the real signature and
            ' versions, so the position is restored afterwards.
            Dim currentPos As Long = reader.Position
            Dim firstChunk = Me.FullyCompressedHeader.Blocks(0)
            Dim chunkCompressedData = reader.ReadBytes(firstChunk.DiskSize)
            reader.Seek(currentPos, System.IO.SeekOrigin.Begin)

            CompressionFlag = CompressionFlags.DetectCompressionMethod(chunkCompressedData, firstChunk.UncompressedSize, reader.Endianness)
            Dim chunkUncompressedData() As Byte = Compressor.Decompress(CompressionFlag, chunkCompressedData, firstChunk.UncompressedSize, Nothing)
            Dim uncompressedSignature As New Signature()
            Using uncompressedReader = New UUncompressedBinaryReader(chunkUncompressedData, 0, currentEndianness) : uncompressedSignature.Read(uncompressedReader, profile) : End Using
            ' When the outer byte order was unknown and the uncompressed signature reports
            ' big-endian, that signature replaces the outer one and its byte order is used from
            ' here on.
            If currentEndianness = Endianness.Unknown AndAlso uncompressedSignature.Endianness = Endianness.BigEndian Then
                Me.Signature = uncompressedSignature
                currentEndianness = Me.Signature.Endianness
            End If

            Using uncompressedReader = New UUncompressedBinaryReader(chunkUncompressedData, 0, currentEndianness)
                ' Skips the four signature bytes in the uncompressed chunk.
                uncompressedReader.Seek(4, System.IO.SeekOrigin.Begin)

                ReadVersion(uncompressedReader, currentEndianness)

                ' This is the position just past the versions in the uncompressed data: 4
                ' signature bytes plus two 16-bit values gives 8.
                FullyCompressedHeaderOffset = uncompressedReader.Position
            End Using

            ' Leaves the outer reader 8 bytes from the start, where the signature plus versions
            ' end.
            reader.Seek(GetCalculatedLocalDataSize(profile), System.IO.SeekOrigin.Begin)

            IsFullyCompressed = True
        End If
    End Sub

    ''' <summary>
    ''' With unknown byte order the file version comes first; otherwise the licensee version is read
    ''' first.
    ''' </summary>
    Private Sub ReadVersion(reader As IUBinaryReader, byteOrder As Endianness)
        If byteOrder = Endianness.Unknown Then
            FileVersion = reader.ReadUInt16()
            LicenseeVersion = reader.ReadUInt16()
        Else
            LicenseeVersion = reader.ReadUInt16()
            FileVersion = reader.ReadUInt16()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same order as ReadVersion, keyed on the signature's byte order, so the written
    ''' bytes read back the same way.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Me.Signature.Write(writer, profile)
        If Me.Signature.Endianness = Endianness.Unknown Then
            writer.WriteUInt16(FileVersion)
            writer.WriteUInt16(LicenseeVersion)
        Else
            writer.WriteUInt16(LicenseeVersion)
            writer.WriteUInt16(FileVersion)
        End If
    End Sub

    ''' <summary>
    ''' Four bytes for the two 16-bit versions plus the signature's size, which gives 4 + 4 = 8.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return 4 +
               Me.Signature.GetCalculatedLocalDataSize(profile)
    End Function

End Class
End Namespace
