' Reads count consecutive records into a list, each created fresh and left to read itself from the
' reader with the profile; zero gives an empty list, negative throws.
Imports UPK.Utils.PackageProfiles

Namespace IO.Readers
	Public Class ArrayReader
		Shared Function Read(Of T As {New, IFileData})(reader As UPK.Utils.IO.Readers.IUBinaryReader, count As Integer, profile As IPackageProfile) As IEnumerable(Of T)
			If count < 0 Then
				Throw New InvalidOperationException($"Invalid array count {count}")
			End If

			Dim list As New List(Of T)

			For index As Integer = 0 To count - 1
				Dim newTValue As New T
				newTValue.Read(reader, profile)
				list.Add(newTValue)
			Next

			Return list
		End Function
	End Class
End Namespace
