Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
    ''' <summary>
    ''' A position stored as three IEEE half floats, 6 bytes.
    ''' </summary>
    <DebuggerDisplay("X:{X}, Y:{Y}, Z:{Z}")>
    Public Class FVectorHalf
        Inherits FileDataBase

        Public Property X As Half

        Public Property Y As Half

        Public Property Z As Half

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each component is rounded to the nearest half float, e.g. 0.1 becomes about 0.09998.
        ''' </summary>
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = CType(x, Half)
            Me.Y = CType(y, Half)
            Me.Z = CType(z, Half)
        End Sub

        Public Function ToVector() As FVector
            Return New FVector(CSng(X), CSng(Y), CSng(Z))
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' Read as UInt16 so that the reader's byte order applies.
            X = BitConverter.UInt16BitsToHalf(reader.ReadUInt16())
            Y = BitConverter.UInt16BitsToHalf(reader.ReadUInt16())
            Z = BitConverter.UInt16BitsToHalf(reader.ReadUInt16())
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteUInt16(BitConverter.HalfToUInt16Bits(X))
            writer.WriteUInt16(BitConverter.HalfToUInt16Bits(Y))
            writer.WriteUInt16(BitConverter.HalfToUInt16Bits(Z))
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' A fixed 6 bytes, matching a vertex size of 6.
            Return 6
        End Function
    End Class
End Namespace
