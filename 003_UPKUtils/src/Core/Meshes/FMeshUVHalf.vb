' Holds a texture coordinate as the raw bit patterns of two half-precision floats, serialized as 4
' bytes, and expands it to the single-precision FMeshUVFloat form.
Namespace Core.Meshes
    Public Class FMeshUVHalf
        Inherits FileDataBase

        Public Property U As UInt16
        Public Property V As Uint16

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            U = reader.ReadUInt16()
            V = reader.ReadUInt16()
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteUInt16(U)
            writer.WriteUInt16(V)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 4
        End Function

        Public Function ToFMeshUVFloat() As FMeshUVFloat
            ' The stored bits are reinterpreted as Half and widened to Single, which is exact, so
            ' converting back to FMeshUVHalf gives the same bits for non-NaN values.
            Dim uValue As Single = CType(BitConverter.UInt16BitsToHalf(U), Single)
            Dim vValue As Single = CType(BitConverter.UInt16BitsToHalf(V), Single)
            Return New FMeshUVFloat() With {
                .U = uValue,
                .V = vValue
            }
        End Function
    End Class
End Namespace
