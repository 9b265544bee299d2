' Holds the bytes a data block will write back to disk. WriteOnlyUncompressedDataBlock keeps
' edited uncompressed data until RecompressData compresses it, or passes it through for
' uncompressed blocks. The result goes into a WriteOnlyDiskDataBlock, which writes the bytes once
' and releases them. Calls must come in that order: uncompressed access, then RecompressData, then
' WriteDiskData.
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles


Namespace Data.Blocks.Storages

    ''' <summary>
    ''' Write-only cache for disk data (as read from a file) 
    ''' </summary>
    Public Class WriteOnlyDiskDataBlock : Implements IWriteOnlyDataBlock

        Private ReadOnly _compressionFlag As CompressionFlag
        Private _data As Byte()


        Public Sub New(data As Byte(), compressionFlag As CompressionFlag)
            If data Is Nothing Then Throw New ArgumentNullException("data")

            _data = data
            _compressionFlag = compressionFlag
        End Sub


        ''' <summary>
        ''' Only blocks stored uncompressed can hand back their disk bytes as uncompressed data.
        ''' </summary>
        Public Function GetUncompressedData() As Byte() Implements IWriteOnlyDataBlock.GetUncompressedData
            If (_compressionFlag = CompressionFlag.None) Then
                Return _data
            End If

            Throw New InvalidOperationException("WriteOnlyDiskDataBlock cannot return uncompressed data")
        End Function

        Public Sub WriteDiskData(writer As IUBinaryWriter) Implements IWriteOnlyDataBlock.WriteDiskData
            ' Releases the bytes after writing, so each instance writes once.
            writer.WriteBytes(_data)
            _data = Nothing
        End Sub

        Public Function RecompressData(compressionFlag As CompressionFlag) As Long Implements IWriteOnlyDataBlock.RecompressData
            ' Disk bytes are final; DiskDataBlockBase recompresses only when dirty, and then its
            ' write storage holds uncompressed data.
            Throw New InvalidOperationException("Attempting to recompress a disk data block")
        End Function
    End Class


    ''' <summary>
    ''' Write-only cache for uncompressed data (to be recompressed to disk data)
    ''' </summary>
    Public Class WriteOnlyUncompressedDataBlock : Implements IWriteOnlyDataBlock

        Private ReadOnly _profile As IPackageProfile
        Private ReadOnly _isDataChunk As Boolean

        Private _compressionFlag As CompressionFlag
        Private _diskData As IWriteOnlyDataBlock
        Private _data As Byte()


        Public Sub New(data As Byte(), diskSize As Long, compressionFlag As CompressionFlag, profile As IPackageProfile, isDataChunk As Boolean)
            If data Is Nothing Then Throw New ArgumentNullException("data")

            _data = data
            _compressionFlag = compressionFlag
            _profile = profile
            _isDataChunk = isDataChunk
        End Sub


        Public Function GetUncompressedData() As Byte() Implements IWriteOnlyDataBlock.GetUncompressedData
            ' Returns the cached array itself, so edits to it change what RecompressData
            ' compresses; after RecompressData it is Nothing.
            Return _data
        End Function

        Public Function RecompressData(compressionFlag As CompressionFlag) As Long Implements IWriteOnlyDataBlock.RecompressData
            Dim diskSize As Long

            ' If current flag is None, there is no compression to be done
            If (_compressionFlag = CompressionFlag.None) Then
                ' The compressionFlag argument is ignored on this path and the flag stays None.
                _diskData = New WriteOnlyDiskDataBlock(_data, _compressionFlag)
                diskSize = _data.Length
            Else
                ' Otherwise recompress with new flag
                _compressionFlag = compressionFlag

                Dim compData As Byte()
                ' Data chunks are compressed into their framed form through CompressedChunk, and
                ' other data into one stream through Compressor.
                If (_isDataChunk) Then
                    compData = CompressedChunk.CreateDiskData(_data, _profile, _compressionFlag)
                Else
                    compData = Compressor.Compress(_compressionFlag, _data, _profile)
                End If

                _diskData = New WriteOnlyDiskDataBlock(compData, _compressionFlag)
                diskSize = compData.Length
            End If

            ' The uncompressed copy is released; only WriteDiskData is usable afterwards, and a
            ' second RecompressData finds no data.
            _data = Nothing
            Return diskSize
        End Function

        ''' <summary>
        ''' Needs RecompressData to have run, since the disk storage is built there.
        ''' </summary>
        Public Sub WriteDiskData(writer As IUBinaryWriter) Implements IWriteOnlyDataBlock.WriteDiskData
            _diskData.WriteDiskData(writer)
        End Sub

    End Class

End Namespace
