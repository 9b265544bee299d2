' Holds a texture coordinate as two single-precision floats, serialized as 8 bytes, and converts
' it to the half-precision form stored by FMeshUVHalf.
Namespace Core.Meshes
    <DebuggerDisplay("{ToString}")>
    Public Class FMeshUVFloat
        Inherits FileDataBase

        Public Property U As Single
        Public Property V As Single

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            U = reader.ReadSingle()
            V = reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteSingle(U)
            writer.WriteSingle(V)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 8
        End Function

        ''' <summary>
        ''' This text is also what the debugger display shows.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"U:{U}, V:{V}"
        End Function

        Public Function ToFMeshUVHalf() As FMeshUVHalf
            ' Each float is narrowed to Half and its raw 16-bit pattern is stored, so precision is
            ' lost, and values beyond the Half range become infinity.
            Dim uBits = BitConverter.HalfToUInt16Bits(CType(U, Half))
            Dim vBits = BitConverter.HalfToUInt16Bits(CType(V, Half))
            Return New FMeshUVHalf() With {
                .U = uBits,
                .V = vBits
            }
        End Function
    End Class
End Namespace
