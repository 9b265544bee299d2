' Wraps one 32-bit float as a package data item that reads and writes exactly four bytes, with
' nothing that depends on the profile. The value is private and is shown only through the debugger
' display.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
    <DebuggerDisplay("{Value}")>
    Public Class SingleArrayItem
        Inherits FileDataBase

        Private _value As Single

        Public Sub New()
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteSingle(_value)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 4
        End Function
    End Class
End Namespace
