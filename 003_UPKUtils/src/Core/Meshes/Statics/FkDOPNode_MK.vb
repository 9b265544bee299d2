' Round-trips nine single-precision floats, read one after another into Data and written back in
' the same order.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPNode_MK
        Inherits FileDataBase
        Public Property Data As IEnumerable(Of Single) = New Single() {}


        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            For i As Integer = 0 To 8
                Data = Data.Append(reader.ReadSingle()).ToArray()
            Next
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            Data.ToList().ForEach(Sub(x) writer.WriteSingle(x))
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' Nine 4-byte floats make 36. WriteData writes every element of Data, so the count
            ' matches only while Data holds nine values.
            Return 4 * 9
        End Function
    End Class
End Namespace
