' Declares a local offset record within file data that reads and writes its offset value through
' the binary reader and writer, and returns a record for a shifted start position.
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace BinaryExports
    Public Interface ILocalOffsetRecord
        Inherits IFileData

#Region "Methods"
        Function GetShiftedRecord(startPos As Long) As ILocalOffsetRecord
        Function ReadOffset(reader As IUBinaryReader) As Long
        Sub WriteOffset(writer As IUBinaryWriter, value As Long)

#End Region

    End Interface
End Namespace
