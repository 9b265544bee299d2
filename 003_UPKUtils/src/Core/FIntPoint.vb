Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' Holds two 32-bit integers stored back to back, X first. StringValue caches the text that
''' ToString returns.
''' </summary>
Public Class FIntPoint
    Inherits FileDataBase

    Public Property X As Integer
    Public Property Y As Integer

    Public Property StringValue As String

    ''' <summary>
    ''' Update and ReadData are the only places that rebuild StringValue, so assigning X or Y
    ''' directly leaves ToString showing the old values.
    ''' </summary>
    Public Sub Update(x As Int32, y As Int32)
        Me.X = x
        Me.Y = y
        StringValue = $"X:{X}, Y:{Y}"
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        X = reader.ReadInt32(IODataType.Any)
        Y = reader.ReadInt32(IODataType.Any)
        StringValue = $"X:{X}, Y:{Y}"
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        writer.WriteInt32(X)
        writer.WriteInt32(Y)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        ' Two Int32 values at 4 bytes each, matching what WriteData emits.
        Return 8
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function
End Class
End Namespace
