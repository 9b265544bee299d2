' Four fixed-layout records that read, write and size themselves through the FileDataBase
' overrides. The first is four Int32 values; the other three start with a UNameIndex followed by
' six Int32s, nine Int32s or 21 raw bytes. In each class WriteData emits exactly what ReadData
' consumed, and GetCalculatedLocalDataSize adds up the same bytes, so changing a count in one
' method means changing it in all three.
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO

Namespace Core
Public Class FMaterialInstanceConstantParameter1
    Inherits FileDataBase

    Public Property Values As IEnumerable(Of Integer)


    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Me.Values = {}
        ' The range is inclusive, so 0 To 3 makes four reads and a size of 4 × 4 = 16 bytes.
        For i = 0 To 3
            Me.Values = Me.Values.Append(
                    reader.ReadInt32(IODataType.Any)).ToArray()
        Next
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        ' Writes whatever Values holds at the time, so a caller that assigns a different-length
        ' sequence changes the output; the size method counts the same sequence, so the two stay
        ' in step.
        Me.Values.ToList().ForEach(
            Sub(x)
                writer.WriteInt32(x)
            End Sub)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return Me.Values.Count() * 4
    End Function
End Class

Public Class FMaterialInstanceConstantParameter2
    Inherits FileDataBase

    Public Property Name As UNameIndex
    Public Property Values As IEnumerable(Of Integer)


    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Me.Name = New UNameIndex()
        ' The name comes before the values in the stream, and WriteData keeps that order.
        Me.Name.Read(reader, profile)
        Me.Values = {}
        ' 0 To 5 reads six values, so the size is the name's size plus 24 bytes.
        For i = 0 To 5
            Me.Values = Me.Values.Append(
                    reader.ReadInt32(IODataType.Any)).ToArray()
        Next
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Me.Name.Write(writer, profile)
        Me.Values.ToList().ForEach(
            Sub(x)
                writer.WriteInt32(x)
            End Sub)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return Me.Name.GetCalculatedLocalDataSize(profile) + (Me.Values.Count() * 4)
    End Function
End Class

Public Class FMaterialInstanceConstantParameter3
    Inherits FileDataBase

    Public Property Name As UNameIndex
    Public Property Values As IEnumerable(Of Integer)


    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Me.Name = New UNameIndex()
        Me.Name.Read(reader, profile)
        Me.Values = {}
        ' 0 To 8 reads nine values, adding 36 bytes after the name.
        For i = 0 To 8
            Me.Values = Me.Values.Append(
                    reader.ReadInt32(IODataType.Any)).ToArray()
        Next
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Me.Name.Write(writer, profile)
        Me.Values.ToList().ForEach(
            Sub(x)
                writer.WriteInt32(x)
            End Sub)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return Me.Name.GetCalculatedLocalDataSize(profile) + (Me.Values.Count() * 4)
    End Function
End Class

Public Class FMaterialInstanceConstantParameter4
    Inherits FileDataBase

    Public Property Name As UNameIndex
    Public Property Values As Byte()

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Me.Name = New UNameIndex()
        Me.Name.Read(reader, profile)
        ' The 21 bytes are kept as an opaque block and written back unchanged; the size counts
        ' them one byte each.
        Me.Values = reader.ReadBytes(21)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Me.Name.Write(writer, profile)
        writer.WriteBytes(Me.Values)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return Me.Name.GetCalculatedLocalDataSize(profile) + Me.Values.Count()
    End Function
End Class
End Namespace
