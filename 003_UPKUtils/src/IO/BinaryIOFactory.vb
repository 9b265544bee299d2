' Hands out readers and writers over one shared, validated set of data blocks, each using the
' endianness fixed at construction. ReloadBlocks replaces the block set that later CreateReader
' and CreateWriter calls work on.
Imports System.IO
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace IO
    Public Class BinaryIOFactory
        Implements IBinaryIOFactory

        Private ReadOnly _endianness As Endianness
        Private _dataBlocks As IEnumerable(Of IDataBlock)

        Public Sub New(dataBlocks As IEnumerable(Of IDataBlock), endianness As Endianness)
            Me.ReloadBlocks(dataBlocks)
            _endianness = endianness
        End Sub

        ''' <summary>
        ''' Null throws, and validation runs before the assignment. If validation throws, the
        ''' previous block set stays in place. In the constructor, the exception stops construction.
        ''' </summary>
        Public Sub ReloadBlocks(dataBlocks As IEnumerable(Of IDataBlock)) Implements IBinaryIOFactory.ReloadBlocks
            If dataBlocks Is Nothing Then Throw New ArgumentNullException(NameOf(dataBlocks))
            DataBlockValidator.ValidateDataBlocks(dataBlocks)
            _dataBlocks = dataBlocks
        End Sub
        ''' <summary>
        ''' Each call builds a fresh reader and seeks it to offset with SeekOrigin.Begin before
        ''' returning it. CreateWriter does the same for writers.
        ''' </summary>
        Public Function CreateReader(offset As Long) As IUBinaryReader Implements IBinaryIOFactory.CreateReader
            Dim stream As New UDataBlockBinaryReader(_dataBlocks, _endianness)
            stream.Seek(offset, SeekOrigin.Begin)
            Return stream
        End Function

        Public Function CreateWriter(offset As Long) As IUBinaryWriter Implements IBinaryIOFactory.CreateWriter
            Dim stream As New UDataBlockBinaryWriter(_dataBlocks, _endianness)
            stream.Seek(offset, SeekOrigin.Begin)
            Return stream
        End Function

    End Class
End Namespace
