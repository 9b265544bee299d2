' Holds a color stored as four bytes in blue, green, red, alpha order, with a cached text form
' #AARRGGBB that is built on read and on Update; e.g. alpha 255 and all channels 127 give
' #FF7F7F7F.
Imports UPK.Utils.IO
Namespace Core
    Public Class FColor
        Inherits FileDataBase

        Public Property StringValue As String
        Public Property B As Byte
        Public Property G As Byte
        Public Property R As Byte
        Public Property A As Byte

        Public Sub Update(b As Byte, g As Byte, r As Byte, a As Byte)
            Me.B = b
            Me.G = g
            Me.R = r
            Me.A = a
            ' Same format as ReadData, so the cached text stays in step with the channels.
            Me.StringValue = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", Me.A, Me.R, Me.G, Me.B)
        End Sub

#Region "Reading/Writing"
        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Me.B = reader.ReadByte
            Me.G = reader.ReadByte
            Me.R = reader.ReadByte
            Me.A = reader.ReadByte

            Me.StringValue = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", Me.A, Me.R, Me.G, Me.B)
        End Sub
        ''' <summary>
        ''' Writes only the channel bytes; StringValue is not stored.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteByte(Me.B)
            writer.WriteByte(Me.G)
            writer.WriteByte(Me.R)
            writer.WriteByte(Me.A)
        End Sub
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' Four single-byte channels, with no profile-dependent fields.
            Return 4
        End Function
#End Region
        Public Overrides Function ToString() As String
            Return Me.StringValue
        End Function

        Public Shared Function CreateNeutralGray() As FColor
            ' Neither this nor Clone sets StringValue, so ToString returns Nothing until Update or
            ' a read.
            Dim result As New FColor With {.A = CByte(255), .R = CByte(127), .G = CByte(127), .B = CByte(127)}
            Return result
        End Function
        Public Function Clone() As FColor
            Return New FColor With {.A = Me.A, .R = Me.R, .G = Me.G, .B = Me.B}
        End Function
    End Class

End Namespace
