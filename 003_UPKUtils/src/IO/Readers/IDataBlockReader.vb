' Declares reading from a data block as raw bytes or through a callback that is given a
' BinaryReader.
Namespace IO.Readers
    Public Interface IDataBlockReader
        Inherits IDataBlockIO

#Region "Methods"
        Function ReadBytes(count As Integer) As Byte()
        Function Read(Of TResult)(readAction As Func(Of System.IO.BinaryReader, TResult)) As TResult
#End Region

    End Interface
End Namespace
