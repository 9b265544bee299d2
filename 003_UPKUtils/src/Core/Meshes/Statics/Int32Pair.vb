' Reads and writes two 32-bit integers as one fixed 8-byte record, kept in Value1 and Value2 in
' file order. ToString joins them with a semicolon, and the debugger display shows the same text.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    <DebuggerDisplay("{ToString()}")>
    Public Class Int32Pair
        Inherits FileDataBase

        Public Property Value1 As Integer
        Public Property Value2 As Integer

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Value1 = reader.ReadInt32(IODataType.Any)
            Value2 = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(Value1)
            writer.WriteInt32(Value2)
        End Sub

        ''' <summary>
        ''' Two Int32 values at four bytes each. Nothing depends on the profile.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 8
        End Function

        Public Overrides Function ToString() As String
            Return $"{Value1};{Value2}"
        End Function
    End Class
End Namespace
