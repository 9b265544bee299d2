Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' Holds four FQuat rows, X, Y, Z and W, that are read and written one after another from the same
''' stream. StringValue is composed from each row's own cached text.
''' </summary>
Public Class FMatrix
    Inherits FileDataBase

    Public Property X As FQuat
    Public Property Y As FQuat
    Public Property Z As FQuat
    Public Property W As FQuat

    Public Property StringValue As String

    ''' <summary>
    ''' Each row consumes the next 16 bytes, so the X, Y, Z, W order here must match WriteData.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        X = New FQuat()
        X.Read(reader, profile)

        Y = New FQuat()
        Y.Read(reader, profile)

        Z = New FQuat()
        Z.Read(reader, profile)

        W = New FQuat()
        W.Read(reader, profile)

        StringValue = $"X:{X}, Y:{Y}, Z:{Z}, W:{W}"
    End Sub

    ''' <summary>
    ''' Calls Write on each row, so all four rows must already be set by ReadData or by the caller.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        X.Write(writer, profile)
        Y.Write(writer, profile)
        Z.Write(writer, profile)
        W.Write(writer, profile)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        ' Four FQuat rows at 16 bytes each.
        Return 64
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function
End Class
End Namespace
