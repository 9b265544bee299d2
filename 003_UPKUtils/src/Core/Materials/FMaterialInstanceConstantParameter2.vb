' Holds a named material parameter stored as a name index followed by six 32-bit integers, and
' reads, writes and sizes those parts in the same order so a round trip reproduces the layout.
Namespace Core.Materials
    Public Class FMaterialInstanceConstantParameter2
        Inherits FileDataBase

        Public Property Name As UNameIndex
        Public Property Values As IEnumerable(Of Int32)

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Name = New UNameIndex()
            Name.Read(reader, profile)
            Values = New Int32() {}
            ' The bounds are inclusive, so exactly six values are read.
            For i = 0 To 5
                Values = Values.Append(reader.ReadInt32(IO.IODataType.Any)).ToArray()
            Next
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            Name.Write(writer, profile)
            Values.ToList().ForEach(Sub(x) writer.WriteInt32(x))
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Dim size As Long = 0
            size += Name.GetCalculatedLocalDataSize(profile)
            ' Six values add 24 bytes to the name's own size.
            size += (Values.Count * 4)
            Return size
        End Function
    End Class
End Namespace
