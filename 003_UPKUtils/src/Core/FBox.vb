' Reads and writes a box as a minimum and a maximum FVector followed by one validity byte, and
' caches a description for ToString.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
Public Class FBox
    Inherits FileDataBase


#Region " Properties "
    Public Property Min As FVector
    Public Property Max As FVector
    Public Property IsValid As Byte
    Public Property StringValue As String
#End Region

    ''' <summary>
    ''' Only IsValid changes, so StringValue keeps the text captured at read time.
    ''' </summary>
    Public Sub Update(isValid As Byte)
        Me.IsValid = isValid
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Min = New FVector()
        Min.Read(reader, profile)
        Max = New FVector()
        Max.Read(reader, profile)
        IsValid = reader.ReadByte()
        ' The {2:X} format shows the validity byte in hexadecimal.
        StringValue = String.Format("Min {0}, Max {1}, IsValid {2:X}", Min, Max, IsValid)
    End Sub

    ''' <summary>
    ''' Min and Max must be assigned first, because WriteData calls them directly.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Min.Write(writer, profile)
        Max.Write(writer, profile)
        writer.WriteByte(IsValid)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' Fixed size: the two vectors plus the one validity byte.
        Return 25
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function
End Class
End Namespace
