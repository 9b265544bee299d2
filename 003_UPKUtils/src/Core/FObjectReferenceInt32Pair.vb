Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' An object reference followed immediately by an Int32, written in the same order it is read.
''' </summary>
Public Class FObjectReferenceInt32Pair
    Inherits FileDataBase

    Public Property ObjectReference As UObjectReference
    Public Property IntValue As Int32

    ''' <summary>
    ''' Exposes the single reference so code that walks object references also reaches this one.
    ''' </summary>
    Public Overrides Function GetObjectReferences(profile As PackageProfiles.IPackageProfile) As IEnumerable(Of UObjectReference)
        Return {ObjectReference}
    End Function

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        ObjectReference = New UObjectReference()
        ObjectReference.Read(reader, profile)
        IntValue = reader.ReadInt32(IODataType.Any)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        ObjectReference.Write(writer, profile)
        writer.WriteInt32(IntValue)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        ' The reference decides its own size; the Int32 adds 4 bytes. For example, an 8-byte
        ' reference gives 12.
        Return ObjectReference.GetCalculatedLocalDataSize(profile) + 4
    End Function
End Class
End Namespace
