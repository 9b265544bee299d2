Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
    ''' <summary>
    ''' Two 4-byte floats, the Vector2D struct property.
    ''' </summary>
    Public Class FVector2D
        Inherits FileDataBase

        Public Property X As Single

        Public Property Y As Single

        ''' <summary>
        ''' StringValue is set only by Update and ReadData, so ToString returns Nothing before
        ''' either runs. Setting X or Y directly leaves the text showing the old numbers.
        ''' </summary>
        Public Property StringValue As String

        Public Sub New()
        End Sub

        Public Sub Update(x As Single, y As Single)
            Me.X = x
            Me.Y = y
            ' The text uses the current culture, so Update(1.5, -2) gives "X:1.5, Y:-2", or
            ' "X:1,5, Y:-2" under a comma-decimal culture.
            StringValue = $"X:{X}, Y:{Y}"
        End Sub

        ''' <summary>
        ''' X is read first, then Y, each as a 4-byte float in the reader's byte order. WriteData
        ''' keeps this order, and together they make up the 8 bytes reported by
        ''' GetCalculatedLocalDataSize.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            X = reader.ReadSingle()
            Y = reader.ReadSingle()
            StringValue = $"X:{X}, Y:{Y}"
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteSingle(X)
            writer.WriteSingle(Y)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 8
        End Function

        Public Overrides Function ToString() As String
            Return StringValue
        End Function
    End Class
End Namespace
