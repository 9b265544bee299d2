' Serializes a named record: a UNameIndex followed by a block of eight 32-bit integers, written
' back in the same order. The byte count adds a fixed size for the integer block to the name's own
' size.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    Public Class FSubSkeleton_MK
        Inherits FileDataBase
        Public Property Name As UNameIndex
        Public Property BoneSet As IEnumerable(Of Integer) = New Integer() {}

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return Name.GetNameIndices(profile)
        End Function

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Name = New UNameIndex()
            Name.Read(reader, profile)

            ' Each of the eight Int32 values is appended and BoneSet is turned back into an array,
            ' so one read leaves BoneSet with eight entries.
            For i = 0 To 7
                BoneSet = BoneSet.Append(reader.ReadInt32(IODataType.Any)).ToArray()
            Next

        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            Name.Write(writer, profile)
            BoneSet.ToList().ForEach(Sub(x) writer.WriteInt32(x))
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 0L
            size = size + Name.GetCalculatedLocalDataSize(profile)
            ' The block counts as 8 × 4 = 32 bytes. WriteData emits every element of BoneSet, so
            ' the two agree only while BoneSet holds eight values.
            size = size + 8 * 4
            Return size
        End Function
    End Class
End Namespace
