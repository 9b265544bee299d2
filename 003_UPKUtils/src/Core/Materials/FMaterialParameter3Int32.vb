' Stores three 32-bit integers, read and written in order, with a constant 12-byte size.
Namespace Core.Materials
    Public Class FMaterialParameter3Int32
        Inherits FileDataBase

        Public Property Values As IEnumerable(Of Int32)

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Values = New Int32() {}
            ' The bounds are inclusive, so exactly three values are read.
            For i = 0 To 2
                Values = Values.Append(reader.ReadInt32(IO.IODataType.Any)).ToArray()
            Next
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ' Values must hold at least three items, and any beyond index 2 are not written.
            For i = 0 To 2
                writer.WriteInt32(Values(i))
            Next
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 12
        End Function
    End Class
End Namespace
