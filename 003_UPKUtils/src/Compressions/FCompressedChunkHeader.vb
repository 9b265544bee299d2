' Reads, writes and sizes the header in front of a compressed chunk. The header holds a signature,
' an optional 32-bit pad, the maximum block size in 32 or 64 bits, and a summary block with the
' total disk and uncompressed sizes, followed by the block entries. The profile decides which
' optional fields exist and whether the layout is supported at all. On read, the number of blocks
' is derived from the summary and the max block size, so the summary must be read before the list.
' Read and write both finish with ValidateSum, which requires the summary to equal the block
' totals.
Imports System.IO
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Packages

Namespace Compressions
Public Class FCompressedChunkHeader
    Inherits FileDataBase

#Region " Fields "
    ''' <summary>
    ''' Compared against the 32-bit block-size field on read, besides being read and written in its
    ''' own right.
    ''' </summary>
    Private _signature As Signature = New Signature()
    ''' <summary>
    ''' Kept only so that the pad is written back exactly as it was read.
    ''' </summary>
    Private _padInt32 As Integer
    Private _maxBlockSize As Long
    Private _sum As FCompressedChunkBlock = New FCompressedChunkBlock()
    Private _blocks As List(Of FCompressedChunkBlock) = New List(Of FCompressedChunkBlock)
#End Region

#Region " Properties "
    Public ReadOnly Property Blocks As IEnumerable(Of FCompressedChunkBlock)
        Get
            Return _blocks
        End Get
    End Property

    Public ReadOnly Property Sum As FCompressedChunkBlock
        Get
            Return _sum
        End Get
    End Property

    Public ReadOnly Property MaxBlockSize As Long
        Get
            Return _maxBlockSize
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Sum is not updated here, so WriteData later throws from ValidateSum unless the summary still
    ''' matches the new totals.
    ''' </summary>
    Public Sub AddBlock(block As FCompressedChunkBlock)
        _blocks.Add(block)
    End Sub

    ''' <summary>
    ''' Follows the field order of ReadData and WriteData. With a Nothing profile, the
    ''' null-conditional checks yield Nothing, which If treats as False, giving no pad and a 4-byte
    ''' block size.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim result As Long = 0
        result += _signature.GetCalculatedLocalDataSize(profile)
        If profile?.FCompressedChunkHeader.HasPadInt32 Then
            result += 4
        End If
        If profile?.FCompressedChunkHeader.HasBlockSize64 Then
            result += 8
        Else
            result += 4
        End If
        result += _sum.GetCalculatedLocalDataSize(profile)
        result += _blocks.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        Return result
    End Function

    ''' <summary>
    ''' The summary is built from the block totals, so ValidateSum's equality checks hold by
    ''' construction. Zero totals or an empty sequence still fail there on write.
    ''' </summary>
    Public Shared Function Create(blocks As IEnumerable(Of FCompressedChunkBlock), profile As IPackageProfile, Optional maxBlockSize As Integer = 131072) As FCompressedChunkHeader
        If Not profile.FCompressedChunkHeader.IsSupported Then
            Throw New NotSupportedException(profile.FCompressedChunkHeader.UnsupportedProfileMessage)
        End If
        Dim result As FCompressedChunkHeader = New FCompressedChunkHeader With {._signature = Signature.CreateCompressedChunkSignature(profile.Id.Endianness), ._maxBlockSize = maxBlockSize}
        result._sum = FCompressedChunkBlock.Create(blocks.Sum(Function(x) x.DiskSize), blocks.Sum(Function(x) x.UncompressedSize))
        result._blocks = blocks.ToList()
        Return result
    End Function

    ''' <summary>
    ''' The / operator works in Double and Ceiling rounds a partial last block up, so 300000 bytes
    ''' at 131072 per block gives 2.29 and then 3.
    ''' </summary>
    Public Shared Function GetBlockCount(uncompressedDataSize As Long, Optional maxBlockSize As Long = 131072) As Integer
        Return CInt(Math.Ceiling(uncompressedDataSize / maxBlockSize))
    End Function

    Public Sub Print()
        For i As Integer = 0 To _blocks.Count() - 1
        Next
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        If profile IsNot Nothing AndAlso Not profile.FCompressedChunkHeader.IsSupported Then
            Throw New NotSupportedException(profile.FCompressedChunkHeader.UnsupportedProfileMessage)
        End If
        _signature.Read(reader, profile)
        If profile?.FCompressedChunkHeader.HasPadInt32 Then
            _padInt32 = reader.ReadInt32(IODataType.Any)
        End If
        If profile?.FCompressedChunkHeader.HasBlockSize64 Then
            _maxBlockSize = reader.ReadInt64(IODataType.MaxBlockSize)
        Else
            ' A value equal to the signature's is taken as the default block size of 131072, the
            ' same default used by Create and GetBlockCount.
            Dim tmp As UInt32 = reader.ReadUInt32(IODataType.MaxBlockSize)
            If tmp = _signature.Value Then
                _maxBlockSize = 131072
            Else
                _maxBlockSize = tmp
            End If
        End If

        _sum.Read(reader, profile)

        ' These checks keep the division below away from zero and stop it from producing a zero or
        ' negative count.
        If _maxBlockSize <= 0 Then
            Throw New InvalidOperationException($"FCompressedChunkHeader max block size must be positive, found {_maxBlockSize}")
        End If
        If _sum.UncompressedSize <= 0 Then
            Throw New InvalidOperationException($"FCompressedChunkHeader uncompressed size must be positive, found {_sum.UncompressedSize}")
        End If
        ' Integer ceiling division: 300000 \ 131072 is 2 with remainder 37856, so the count
        ' becomes 3.
        Dim blockCountLong As Long = _sum.UncompressedSize \ _maxBlockSize
        If _sum.UncompressedSize Mod _maxBlockSize <> 0 Then
            blockCountLong += 1
        End If
        ' Rejects counts that CInt could not hold when the summary size is huge relative to the
        ' block size.
        If blockCountLong > Integer.MaxValue Then
            Throw New InvalidOperationException($"FCompressedChunkHeader block count {blockCountLong} is out of range")
        End If
        Dim blockCount As Integer = CInt(blockCountLong)
        ' Clearing means a second read on the same instance does not keep blocks from an earlier
        ' read.
        _blocks.Clear()
        Dim tmpUncompressedDataSize As Long = 0
        For i As Integer = 0 To blockCount - 1
            Dim block As New FCompressedChunkBlock()
            block.Read(reader, profile)
            _blocks.Add(block)
            tmpUncompressedDataSize += block.UncompressedSize
        Next
        ValidateSum(_sum, _blocks)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If Not profile.FCompressedChunkHeader.IsSupported Then
            Throw New NotSupportedException(profile.FCompressedChunkHeader.UnsupportedProfileMessage)
        End If
        _signature.Write(writer, profile)
        If profile?.FCompressedChunkHeader.HasPadInt32 Then
            writer.WriteInt32(_padInt32)
        End If
        If profile?.FCompressedChunkHeader.HasBlockSize64 Then
            writer.WriteInt64(_maxBlockSize)
        Else
            ' The Long value is narrowed to 32 bits for layouts without HasBlockSize64.
            writer.WriteInt32(_maxBlockSize)
        End If
        _sum.Write(writer, profile)
        For i As Integer = 0 To _blocks.Count - 1
            Dim block As FCompressedChunkBlock = _blocks(i)
            block.Write(writer, profile)
        Next
        ValidateSum(_sum, _blocks)
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException when the max block size or either summary size is zero, or
    ''' when there are no blocks. It also throws when a summary size differs from its block total,
    ''' reporting the difference as block total minus summary.
    ''' </summary>
    Private Sub ValidateSum(sumBlock As FCompressedChunkBlock, blockList As IEnumerable(Of FCompressedChunkBlock))
        If _maxBlockSize = 0 Then
            Throw New InvalidOperationException("FCompressedChunkHeader max block size cannot be 0")
        End If
        If _sum.UncompressedSize = 0 Then
            Throw New InvalidOperationException("FCompressedChunkHeader uncompressed size cannot be 0")
        End If
        If _sum.DiskSize = 0 Then
            Throw New InvalidOperationException("FCompressedChunkHeader disk size cannot be 0")
        End If
        If Not blockList.Any Then
            Throw New InvalidOperationException("FCompressedChunkHeader must have at least one block")
        End If
        Dim totalUncompressedSize As Long = blockList.Sum(Function(x) x.UncompressedSize)
        Dim totalDiskSize As Long = blockList.Sum(Function(x) x.DiskSize)
        If _sum.UncompressedSize <> totalUncompressedSize Then
            Throw New InvalidOperationException($"FCompressedChunkHeader: uncompressed size is {_sum.UncompressedSize}, " & $"sum of blocks uncompressed size is {totalUncompressedSize}, " & $"Diff = {totalUncompressedSize - _sum.UncompressedSize}")
        End If
        If _sum.DiskSize <> totalDiskSize Then
            Throw New InvalidOperationException($"FCompressedChunkHeader: disk size is {_sum.DiskSize}, " & $"sum of blocks disk size is {totalDiskSize}, " & $"Diff = {totalDiskSize - _sum.DiskSize}")
        End If
    End Sub
End Class
End Namespace
