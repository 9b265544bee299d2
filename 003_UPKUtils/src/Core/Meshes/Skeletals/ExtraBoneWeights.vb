' Holds two bone indices and two matching weights as raw bytes, stored as the indices first and
' then the weights, in a fixed 4-byte record.
Namespace Core.Meshes.Skeletals
    Public Class ExtraBoneWeights
        Inherits FileDataBase

        Public Property BoneIndices As Byte()
        Public Property BoneWeights As Byte()

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The arrays are stored as given. Write emits their actual lengths while the size stays 4,
        ''' so each array should hold exactly two bytes.
        ''' </summary>
        Public Sub New(boneIndices As Byte(), boneWeights As Byte())
            Me.BoneIndices = boneIndices
            Me.BoneWeights = boneWeights
        End Sub

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            BoneIndices = reader.ReadBytes(2)
            BoneWeights = reader.ReadBytes(2)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteBytes(BoneIndices)
            writer.WriteBytes(BoneWeights)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 4
        End Function
    End Class

End Namespace
