' Declares writing to a data block from a byte array or through a callback that is given a
' BinaryWriter.
Namespace IO.Writers
    Public Interface IDataBlockWriter
        Inherits IDataBlockIO

#Region "Methods"
        Sub Write(data As Byte())
        Sub Write(writeaction As Action(Of System.IO.BinaryWriter))
#End Region

    End Interface
End Namespace
