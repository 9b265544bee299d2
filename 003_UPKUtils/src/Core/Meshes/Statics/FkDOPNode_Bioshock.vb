' Serializes four FVector values followed by a TArray of Int32 items, in that order. The size is
' the four vectors' own sizes plus the array's size.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPNode_Bioshock
        Inherits FileDataBase
        ''' <summary>
        ''' These are public fields rather than properties. WriteData and the size calculation index
        ''' entries 0 to 3, so the list needs at least four vectors, which is what ReadData leaves.
        ''' </summary>
        Public Vectors As List(Of FVector)
        Public IntArray As TArray(Of Int32ArrayItem)

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Vectors = New List(Of FVector)()
            ' The bounds 0 To 3 are inclusive, giving four vectors.
            For i = 0 To 3
                Dim vector = New FVector()
                vector.Read(reader, profile)
                Vectors.Add(vector)
            Next
            IntArray = New TArray(Of Int32ArrayItem)()
            IntArray.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            For i = 0 To 3
                Vectors(i).Write(writer, profile)
            Next
            IntArray.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 0L
            For i = 0 To 3
                size = size + Vectors(i).GetCalculatedLocalDataSize(profile)
            Next
            size = size + IntArray.GetCalculatedLocalDataSize(profile)
            Return size
        End Function
    End Class
End Namespace
