' Stores four 32-bit integers, read and written in order, with a constant 16-byte size.
Namespace Core.Materials
    Public Class FMaterialParameter4Int32
        Inherits FileDataBase

        Public Property Values As IEnumerable(Of Int32)

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Values = New Int32() {}
            ' The bounds are inclusive, so exactly four values are read.
            For i = 0 To 3
                Values = Values.Append(reader.ReadInt32(IO.IODataType.Any)).ToArray()
            Next
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ' Values must hold at least four items, and any beyond index 3 are not written.
            For i = 0 To 3
                writer.WriteInt32(Values(i))
            Next
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 16
        End Function
    End Class
End Namespace
