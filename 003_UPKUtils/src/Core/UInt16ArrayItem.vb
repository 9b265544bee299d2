' Wraps a single unsigned 16-bit or 32-bit value as a fixed-width file record with a parameterless
' constructor, which lets it serve as a TArray or TBulkArray element. The value comes from the
' constructor or from reading and is otherwise read-only.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	<DebuggerDisplay("{Value}")>
	Public Class UInt16ArrayItem
		Inherits FileDataBase

		Dim _value As UShort

		Public ReadOnly Property Value As UShort
			Get
				Return _value
			End Get
		End Property

		Public Sub New()
		End Sub

		Public Sub New(value As Integer)
			_value = value
		End Sub

		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			_value = reader.ReadUInt16
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			writer.WriteUInt16(_value)
		End Sub

		''' <summary>
		''' This constant, and 4 for the 32-bit kind, is what a bulk array compares against its
		''' stored element size.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return 2
		End Function
	End Class

	<DebuggerDisplay("{Value}")>
	Public Class UInt32ArrayItem
		Inherits FileDataBase

		Dim _value As UInt32
		Public ReadOnly Property Value As UInt32
			Get
				Return _value
			End Get
		End Property

		Public Sub New()
		End Sub

		Public Sub New(value As Integer)
			_value = value
		End Sub

		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			_value = reader.ReadUInt32
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			writer.WriteUInt32(_value)
		End Sub

		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Return 4
		End Function
	End Class
End Namespace
