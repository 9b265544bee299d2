' Wraps one Int16 array element, read and written as two bytes in the reader's or writer's byte
' order; Value changes only through the constructor or ReadData.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	''' <summary>
	''' A signed two-byte array element.
	''' </summary>
	<DebuggerDisplay("{Value}")>
	Public Class Int16ArrayItem
		Inherits FileDataBase

		Dim _value As Short

		Public ReadOnly Property Value As Short
			Get
				Return _value
			End Get
		End Property

		Public Sub New()
		End Sub

		''' <summary>
		''' The Integer narrows to Short, so it must lie within -32768..32767; 40000, for example,
		''' does not fit.
		''' </summary>
		Public Sub New(value As Integer)
			_value = value
		End Sub

		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			_value = reader.ReadInt16
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			writer.WriteInt16(_value)
		End Sub

		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return 2
		End Function
	End Class
End Namespace
