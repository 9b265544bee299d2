' Holds a named material parameter stored as a name index followed by a 21-byte block, kept as raw
' bytes and written back unchanged.
Namespace Core.Materials
    Public Class FMaterialInstanceConstantParameter4
        Inherits FileDataBase

        Public Property Name As UNameIndex
        Public Property Values As Byte()

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Name = New UNameIndex()
            Name.Read(reader, profile)
            ' Write and the size use the current Values length, so a replacement array of another
            ' length changes the output size.
            Values = reader.ReadBytes(21)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            Name.Write(writer, profile)
            writer.WriteBytes(Values)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Dim size As Long = 0
            size += Name.GetCalculatedLocalDataSize(profile)
            size += Values.Count()
            Return size
        End Function
    End Class
End Namespace
