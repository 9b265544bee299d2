Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	Public Class UDataBlockArray
		Inherits FileDataBase
		Implements IO.IOffset

		Public Property Count As Integer

		Public Property Offset As Long Implements IO.IOffset.Offset

		Public Property IsOffset64 As Boolean
		Public Property HasObfuscatedCount As Boolean

#Region "FileDataBase Members"
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			Dim _count = reader.ReadInt32
			If IsOffset64 Then
				Offset = reader.ReadInt64
			Else
				Offset = reader.ReadUInt32
			End If

			' E.g. a stored value of 105 with offset 100 gives Count 5, and writing Count 5 at
			' offset 100 stores 105 again.
			If HasObfuscatedCount Then
				Count = _count - Offset
			Else
				Count = _count
			End If
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			Dim _count = 0
			If HasObfuscatedCount Then
				_count = Count + Offset
			Else
				_count = Count
			End If
			writer.WriteInt32(_count)
			If IsOffset64 Then
				writer.WriteInt64(Offset)
			Else
				writer.WriteUInt32(Offset)
			End If
		End Sub

		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return If(IsOffset64, 12, 8)
		End Function

		Public Overrides Function ToString() As String
			Return $"offset={Offset}, count={Count}"
		End Function
#End Region
	End Class
End Namespace
