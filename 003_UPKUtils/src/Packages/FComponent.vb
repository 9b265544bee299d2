' Serializes a component record as a name-table reference followed by a 32-bit integer, read and
' written in that same order.
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO

Namespace Packages
    Public Class FComponent
        Inherits FileDataBase

        Private _name As New UNameIndex
        Private _unknownInt32 As Integer

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' The name index's size under the profile plus 4 bytes for the trailing integer.
            Return _name.GetCalculatedLocalDataSize(profile) + 4
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _name.Read(reader, profile)
            ' The value is not interpreted; it is kept so WriteData can emit it back unchanged.
            _unknownInt32 = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            _name.Write(writer, profile)
            writer.WriteInt32(_unknownInt32)
        End Sub

        Public Overrides Function ToString() As String
            Return $"{_name} - {_unknownInt32}"
        End Function
    End Class
End Namespace
