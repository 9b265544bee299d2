Namespace Core
    Public Class FVector3D
        Inherits FileDataBase

#Region "Public Properties"

        Public Property X As Single

        Public Property Y As Single

        Public Property Z As Single

        Public Property StringValue As String

#End Region

#Region "Constructors"

        Public Sub New()
        End Sub

#End Region

#Region "Public Methods"

        Public Sub Update(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Each component is a 4-byte float decoded with BitConverter in machine byte order. The
        ''' three make 12 bytes, matching GetCalculatedLocalDataSize.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Dim bytesX As Byte() = reader.ReadBytes(4)
            X = BitConverter.ToSingle(bytesX)

            Dim bytesY As Byte() = reader.ReadBytes(4)
            Y = BitConverter.ToSingle(bytesY)

            Dim bytesZ As Byte() = reader.ReadBytes(4)
            Z = BitConverter.ToSingle(bytesZ)

            ' StringValue is only set here. Update leaves it unchanged, and ToString returns
            ' Nothing before any read.
            StringValue = $"X:{X}, Y:{Y} Z:{Z}"
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteBytes(BitConverter.GetBytes(X))
            writer.WriteBytes(BitConverter.GetBytes(Y))
            writer.WriteBytes(BitConverter.GetBytes(Z))
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 12L
        End Function

        Public Overrides Function ToString() As String
            Return StringValue
        End Function

#End Region

    End Class
End Namespace
