Namespace Core.Materials
    ''' <summary>
    ''' A material expression reference followed by its string (a map entry of expression to
    ''' string). Read, write and size all use that order; the smallest entry is 8 bytes.
    ''' </summary>
    Public Class FMaterialExpressionWithString
        Inherits FileDataBase

        Public Property ExpressionRef As UObjectReference
        Public Property Value As FString

        Public Overrides Function GetObjectReferences(profile As PackageProfiles.IPackageProfile) As IEnumerable(Of UObjectReference)
            Return {ExpressionRef}
        End Function

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            ExpressionRef = New UObjectReference()
            ExpressionRef.Read(reader, profile)
            Value = New FString()
            Value.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ExpressionRef.Write(writer, profile)
            Value.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return ExpressionRef.GetCalculatedLocalDataSize(profile) + Value.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
