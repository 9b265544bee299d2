Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' Holds four single-precision colour channels. On disk the order is R, G, B, A, while Update and
''' StringValue list B first.
''' </summary>
Public Class FLinearColor
    Inherits FileDataBase

    Public Property B As Single
    Public Property G As Single
    Public Property R As Single
    Public Property A As Single

    Public Property StringValue As String

    ''' <summary>
    ''' Parameters arrive in B, G, R, A order. Each one is assigned to the channel of the same name,
    ''' so the parameter order does not change the stream order.
    ''' </summary>
    Public Sub Update(b As Single, g As Single, r As Single, a As Single)
        Me.R = r
        Me.G = g
        Me.B = b
        Me.A = a
        StringValue = $"B:{B}, G:{G}, R:{R}, A:{A}"
    End Sub

    ''' <summary>
    ''' The read order R, G, B, A must match WriteData exactly, or a round trip swaps channels.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        R = reader.ReadSingle()
        G = reader.ReadSingle()
        B = reader.ReadSingle()
        A = reader.ReadSingle()
        StringValue = $"B:{B}, G:{G}, R:{R}, A:{A}"
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        writer.WriteSingle(R)
        writer.WriteSingle(G)
        writer.WriteSingle(B)
        writer.WriteSingle(A)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        ' Four singles at 4 bytes each.
        Return 16
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function
End Class
End Namespace
