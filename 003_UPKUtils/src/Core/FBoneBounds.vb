' Reads and writes a bone index followed by a minimum and a maximum FVector, in that order, and
' caches a readable description for ToString.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
Public Class FBoneBounds
    Inherits FileDataBase

#Region " Properties "
    Public Property BoneIndex As Integer
    Public Property Min As FVector
    Public Property Max As FVector
    Public Property StringValue As String
#End Region

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Me.BoneIndex = reader.ReadInt32(IODataType.Any)
        Me.Min = New FVector()
        Me.Min.Read(reader, profile)
        Me.Max = New FVector()
        Me.Max.Read(reader, profile)
        ' StringValue is built only here, so it stays Nothing for instances filled through the
        ' properties and is not refreshed when they change.
        Me.StringValue = String.Format("Min {0}, Max {1}, Bone Index {2}", Me.Min, Me.Max, Me.BoneIndex)
    End Sub

    ''' <summary>
    ''' Min and Max must be set before writing, because they are used without null checks.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteInt32(Me.BoneIndex)
        Me.Min.Write(writer, profile)
        Me.Max.Write(writer, profile)
    End Sub

    ''' <summary>
    ''' Fixed size: the 4-byte index plus the two vectors.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return 28
    End Function

    Public Overrides Function ToString() As String
        Return Me.StringValue
    End Function
End Class
End Namespace
