' Pairs one FString with a TArray of FString, which are read and written back to back in that
' order. Its size is the sum of the two parts' own sizes. Both parts are created with the
' instance, so a read fills them in place.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public Class FStringKVP
    Inherits FileDataBase

    Private _string As New FString
    Private _stringArray As New TArray(Of FString)

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        _string.Read(reader, profile)
        _stringArray.Read(reader, profile)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        _string.Write(writer, profile)
        _stringArray.Write(writer, profile)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return _string.GetCalculatedLocalDataSize(profile) + _stringArray.GetCalculatedLocalDataSize(profile)
    End Function

End Class
End Namespace
