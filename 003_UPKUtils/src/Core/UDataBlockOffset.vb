' Holds a single file offset, read and written as an unsigned 32-bit value or, when IsOffset64 is
' set, as a signed 64-bit value; its computed size follows that width.
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	Public Class UDataBlockOffset
		Inherits FileDataBase
		Implements IO.IOffset

		Public Property Offset As Long Implements IO.IOffset.Offset

		''' <summary>
		''' Must be set before reading, since it picks the field width.
		''' </summary>
		Public Property IsOffset64 As Boolean

#Region "FileDataBase Members"
		Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As IPackageProfile)
			If IsOffset64 Then
				Offset = reader.ReadInt64
			Else
				Offset = reader.ReadUInt32
			End If
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If IsOffset64 Then
				writer.WriteInt64(Offset)
			Else
				writer.WriteUInt32(Offset)
			End If
		End Sub

		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return If(IsOffset64, 8, 4)
		End Function

		Public Overrides Function ToString() As String
			Return Offset.ToString()
		End Function
#End Region
	End Class
End Namespace
