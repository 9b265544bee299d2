' Stores one vertex's packed tangent, optional binormal and normal, serialized in that order.
' HasBinormal decides whether the binormal is read, written and counted, so it must be set before
' ReadData and must match the layout expected on write.
Namespace Core.Meshes.Statics

	Public Class FStaticMeshNormal_MK
		Inherits FileDataBase


		Public Property Tangent As FPackedNormal
		Public Property Binormal As FPackedNormal
		Public Property Normal As FPackedNormal

		Public Property HasBinormal As Boolean

		Public Sub New()
			MyBase.New
		End Sub

		''' <summary>
		''' Builds the entry from the factory's tangent space at index, keeping whatever binormal
		''' the factory returns; withBinormal only controls whether it is serialized.
		''' </summary>
		Public Sub New(index As Integer,
					   tangentFactory As UPK.Utils.Meshes.IUE3TangentSpaceFactory,
					   withBinormal As Boolean)
			HasBinormal = withBinormal
			Dim tangentSpace = tangentFactory.GetTangentSpace(index, withBinormal)
			Tangent = tangentSpace.Tangent
			Binormal = tangentSpace.Binormal
			Normal = tangentSpace.Normal
		End Sub

		Public Function GetTangentSpace() As UPK.Utils.Meshes.FBXTangentSpace
			Return New UPK.Utils.Meshes.FBXTangentSpace(Normal, Binormal, Tangent)
		End Function

		Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
			Tangent = New FPackedNormal
			Tangent.Read(reader, profile)

			' Without a binormal the record is just tangent then normal, so a wrong flag misaligns
			' every field read after it.
			If HasBinormal Then
				Binormal = New FPackedNormal
				Binormal.Read(reader, profile)
			End If

			Normal = New FPackedNormal
			Normal.Read(reader, profile)
		End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            Tangent.Write(writer, profile)
            ' Binormal must be set whenever HasBinormal is True, or this line throws.
            If HasBinormal Then Binormal.Write(writer, profile)
            Normal.Write(writer, profile)
        End Sub

        ''' <summary>
        ''' The size is the sum of the packed parts; with HasBinormal False, a binormal that is set
        ''' still adds nothing.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
			Dim result As Long = 0
			result += Tangent.GetCalculatedLocalDataSize(profile)
			If HasBinormal Then result += Binormal.GetCalculatedLocalDataSize(profile)
			result += Normal.GetCalculatedLocalDataSize(profile)
            Return result
        End Function
    End Class
End Namespace
