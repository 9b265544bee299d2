' Round-trips eight TArrays in a fixed order, two of Int32 items followed by six of UInt16 items,
' without interpreting their contents. The fields are private and are filled only by ReadData, so
' WriteData and GetCalculatedLocalDataSize depend on a prior read.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FPS3StaticMeshData
        Inherits FileDataBase
        ''' <summary>
        ''' The declaration order is the stream order. Reading, writing and sizing all walk _unk1
        ''' through _unk8 in sequence, and moving any one of them would misalign everything after
        ''' it.
        ''' </summary>
        Private _unk1 As TArray(Of Int32ArrayItem)
        Private _unk2 As TArray(Of Int32ArrayItem)
        Private _unk3 As TArray(Of UInt16ArrayItem)
        Private _unk4 As TArray(Of UInt16ArrayItem)
        Private _unk5 As TArray(Of UInt16ArrayItem)
        Private _unk6 As TArray(Of UInt16ArrayItem)
        Private _unk7 As TArray(Of UInt16ArrayItem)
        Private _unk8 As TArray(Of UInt16ArrayItem)

        ''' <summary>
        ''' Each array is created fresh before reading, so contents from any earlier read are
        ''' discarded.
        ''' </summary>
        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            _unk1 = New TArray(Of Int32ArrayItem)()
            _unk1.Read(reader, profile)
            _unk2 = New TArray(Of Int32ArrayItem)()
            _unk2.Read(reader, profile)
            _unk3 = New TArray(Of UInt16ArrayItem)()
            _unk3.Read(reader, profile)
            _unk4 = New TArray(Of UInt16ArrayItem)()
            _unk4.Read(reader, profile)
            _unk5 = New TArray(Of UInt16ArrayItem)()
            _unk5.Read(reader, profile)
            _unk6 = New TArray(Of UInt16ArrayItem)()
            _unk6.Read(reader, profile)
            _unk7 = New TArray(Of UInt16ArrayItem)()
            _unk7.Read(reader, profile)
            _unk8 = New TArray(Of UInt16ArrayItem)()
            _unk8.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _unk1.Write(writer, profile)
            _unk2.Write(writer, profile)
            _unk3.Write(writer, profile)
            _unk4.Write(writer, profile)
            _unk5.Write(writer, profile)
            _unk6.Write(writer, profile)
            _unk7.Write(writer, profile)
            _unk8.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' The total is the sum of each array's own reported size, with nothing added between
            ' them.
            Return 0L + _unk1.GetCalculatedLocalDataSize(profile) + _unk2.GetCalculatedLocalDataSize(profile) + _unk3.GetCalculatedLocalDataSize(profile) + _unk4.GetCalculatedLocalDataSize(profile) + _unk5.GetCalculatedLocalDataSize(profile) + _unk6.GetCalculatedLocalDataSize(profile) + _unk7.GetCalculatedLocalDataSize(profile) + _unk8.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
