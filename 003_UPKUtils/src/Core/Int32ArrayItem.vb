' Wraps one Int32 array element, read and written as four bytes in the reader's or writer's byte
' order.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	''' <summary>
	''' A signed four-byte array element.
	''' </summary>
	<DebuggerDisplay("{Value}")>
	Public Class Int32ArrayItem
		Inherits FileDataBase

		Dim _value As Integer

		Public ReadOnly Property Value As Integer
			Get
				Return _value
			End Get
		End Property

		''' <summary>
		''' No constructor takes a value, so Value stays 0 until ReadData fills it.
		''' </summary>
		Public Sub New()
		End Sub

		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			_value = reader.ReadInt32
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			writer.WriteInt32(_value)
		End Sub

		''' <summary>
		''' Matches the four bytes that ReadData consumes and WriteData emits.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return 4
		End Function
	End Class
End Namespace
