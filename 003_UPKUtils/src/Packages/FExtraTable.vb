' Describes extra-table entries and their chunks. Each entry holds a 64-bit id, a string name, an
' array of chunks and a 32-bit flag. Each chunk records the uncompressed and on-disk size and
' offset of a piece of bulk data. Fields are read and written in one fixed order, and the
' calculated sizes add up those byte counts. Chunks also serve as IBulkDataStorage, picking the
' uncompressed or the disk values according to their CompressionFlag.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO

Namespace Packages
    Public Class FExtraTableEntry
        Inherits FileDataBase

        Public Id As ULong
        Public Name As New FString
        Public Chunks As New TArray(Of FExtraTableEntryChunk)
        Public CompressionFlagUInt32 As Integer

        Public Sub Print()
            For Each chunk In Chunks.Items
            Next
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' 8 bytes for Id, the string's own size, the chunk array's size and 4 bytes for the
            ' flag.
            Return 0 +
                8 +
                Name.GetCalculatedLocalDataSize(profile) +
                Chunks.GetCalculatedLocalDataSize(profile) +
                4
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Id = reader.ReadUInt64()
            Name.Read(reader, profile)
            Chunks.Read(reader, profile)
            CompressionFlagUInt32 = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteUInt64(Id)
            Name.Write(writer, profile)
            Chunks.Write(writer, profile)
            writer.WriteUInt32(CompressionFlagUInt32)
        End Sub
    End Class

    Public Class FExtraTableEntryChunk
        Inherits FileDataBase
        Implements IBulkDataStorage

        Private _UncompressedSize As Long
        Private _DiskSize As Long
        Private _UncompressedOffset As Long
        Private _DiskOffset As Long

        Public Property UncompressedSize As Long
            Get
                Return _UncompressedSize
            End Get
            Set(value As Long)
                _UncompressedSize = value
            End Set
        End Property

        Public Property DiskSize As Long
            Get
                Return _DiskSize
            End Get
            Set(value As Long)
                _DiskSize = value
            End Set
        End Property

        Public Property UncompressedOffset As Long
            Get
                Return _UncompressedOffset
            End Get
            Set(value As Long)
                _UncompressedOffset = value
            End Set
        End Property

        Public Property DiskOffset As Long
            Get
                Return _DiskOffset
            End Get
            Set(value As Long)
                _DiskOffset = value
            End Set
        End Property

        Public ReadOnly Property Offset() As Long Implements IBulkDataStorage.Offset
            Get
                ' With no compression the data is located by its uncompressed offset; any other
                ' flag reports the disk offset.
                Return If(CompressionFlag = Compressions.CompressionFlag.None, UncompressedOffset, DiskOffset)
            End Get
        End Property

        Private ReadOnly Property IBulkDataStorage_DiskSize() As Long Implements IBulkDataStorage.DiskSize
            Get
                ' The chosen 64-bit size goes through CInt, so a value above Integer.MaxValue
                ' raises OverflowException.
                Return If(CompressionFlag = Compressions.CompressionFlag.None, CInt(UncompressedSize), CInt(DiskSize))
            End Get
        End Property

        ''' <summary>
        ''' Not read or written with the chunk's 32 bytes, so it holds the enum's default until set
        ''' separately; Offset and both size views depend on it.
        ''' </summary>
        Public Property CompressionFlag As CompressionFlag Implements IBulkDataStorage.CompressionFlag

        Private ReadOnly Property IBulkDataStorage_UncompressedSize() As Integer Implements IBulkDataStorage.UncompressedSize
            Get
                Return CInt(UncompressedSize)
            End Get
        End Property

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Four Int64 fields at 8 bytes each.
            Return 32
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            UncompressedSize = reader.ReadInt64(IODataType.Any)
            DiskSize = reader.ReadInt64(IODataType.Any)
            UncompressedOffset = reader.ReadInt64(IODataType.Any)
            DiskOffset = reader.ReadInt64(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt64(UncompressedSize)
            writer.WriteInt64(DiskSize)
            writer.WriteInt64(UncompressedOffset)
            writer.WriteInt64(DiskOffset)
        End Sub

        Public Overrides Function ToString() As String
            Return $"Disk: {DiskOffset} ({DiskSize}B), Uncomp: {UncompressedOffset} ({UncompressedSize}B)"
        End Function
    End Class

End Namespace
