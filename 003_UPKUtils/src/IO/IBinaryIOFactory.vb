' Declares a factory that creates readers and writers at a given offset and reloads a set of data
' blocks.
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace IO
    Public Interface IBinaryIOFactory

#Region "Methods"
        Sub ReloadBlocks(dataBlocks As IEnumerable(Of IDataBlock))
        Function CreateReader(offset As Long) As IUBinaryReader
        Function CreateWriter(offset As Long) As IUBinaryWriter
#End Region

    End Interface
End Namespace
