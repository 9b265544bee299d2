Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
''' <summary>
''' Abstract base that keeps the packed data as one raw UInt32. It reads, writes and sizes that
''' value without decoding it, and subclasses inherit that behaviour.
''' </summary>
Public MustInherit Class FPackedVectorBase
    Inherits FileDataBase

    Public Property Value As UInt32

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Value = reader.ReadUInt32(IODataType.Any)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteUInt32(Value)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' One UInt32, so always 4 bytes.
        Return 4
    End Function
End Class
End Namespace
