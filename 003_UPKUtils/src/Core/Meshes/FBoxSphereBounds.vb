' Serializes a bounding volume as an origin vector, a box extent vector and a single-precision
' sphere radius, in the same fixed order for read, write and size.
Namespace Core.Meshes

    Public Class FBoxSphereBounds
        Inherits FileDataBase

        Public Property Origin As FVector
        Public Property BoxExtent As FVector
        Public Property SphereRadius As Single

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Origin = New FVector()
            Origin.Read(reader, profile)
            BoxExtent = New FVector()
            BoxExtent.Read(reader, profile)
            ' Read creates new vectors each time, so any previously assigned instances are
            ' replaced.
            SphereRadius = reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            Origin.Write(writer, profile)
            BoxExtent.Write(writer, profile)
            writer.WriteSingle(SphereRadius)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Dim size As Long = 0
            size += Origin.GetCalculatedLocalDataSize(profile)
            size += BoxExtent.GetCalculatedLocalDataSize(profile)
            ' The vector sizes come from FVector itself, so only the radius is counted here, as a
            ' fixed 4 bytes.
            size += 4
            Return size
        End Function
    End Class
End Namespace
