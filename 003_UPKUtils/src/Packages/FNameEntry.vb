' Represents a name-table entry: a string, then a 32-bit flags word in profiles that have flags,
' plus a second word when the profile uses 64-bit flags. The profile sets the string's
' zero-terminator and byte-length-prefix options, and both are applied to the FString before every
' read and write. Create builds a new entry and may copy flags from a template, while Update
' replaces only the text and leaves the flags as they were.
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers

Namespace Packages
    Public Class FNameEntry
        Inherits FileDataBase

#Region "Properties"
        Private _name As New FString
        Private _flags As Integer
        Private _flags2 As Integer

        Public ReadOnly Property Value As String
            Get
                Return _name?.Value
            End Get
        End Property

        Public ReadOnly Property Name As FString
            Get
                Return _name
            End Get
        End Property
#End Region

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Example: 64-bit flags add 8 bytes to the string's size, 32-bit flags add 4, and a
            ' profile without flags adds nothing.
            Dim size = _name.GetCalculatedLocalDataSize(profile)
            If profile.FNameEntry.HasFlags Then
                If profile.FNameEntry.Has64BitFlags Then
                    size += 8
                Else
                    size += 4
                End If
            End If

            Return size
        End Function

        Public Shared Function Create(profile As IPackageProfile, value As String, isUnicode As Boolean, template As FNameEntry) As FNameEntry
            Dim newName As New FNameEntry()
            ' Without a template, or in a profile without flags, both flag words stay 0.
            If template IsNot Nothing AndAlso profile.FNameEntry.HasFlags Then
                newName._flags = template._flags
                If profile.FNameEntry.Has64BitFlags Then
                    newName._flags2 = template._flags2
                End If
            End If

            newName._name.IsEndedWithZero = profile.FNameEntry.IsNameEndedWithZero
            newName._name.IsLenghtAsByte = profile.FNameEntry.IsLenghtAsByte

            newName._name.Update(value, isUnicode)
            Return newName
        End Function

        Public Sub Update(value As String)
            _name.Update(value)
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' Profiles that cannot hold name entries stop here with the profile's own message,
            ' before anything is read from the stream.
            If Not profile.FNameEntry.IsSupported Then
                Throw New NotSupportedException(profile.FNameEntry.UnsupportedProfileMessage)
            End If

            _name.IsEndedWithZero = profile.FNameEntry.IsNameEndedWithZero
            _name.IsLenghtAsByte = profile.FNameEntry.IsLenghtAsByte
            _name.Read(reader, profile)
            If profile.FNameEntry.HasFlags Then
                _flags = reader.ReadInt32()
                If profile.FNameEntry.Has64BitFlags Then
                    _flags2 = reader.ReadInt32()
                End If
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FNameEntry.IsSupported Then
                Throw New NotSupportedException(profile.FNameEntry.UnsupportedProfileMessage)
            End If

            ' Setting these again ties the output format to the profile passed to this write, not
            ' to the settings in place when the entry was read or created.
            _name.IsEndedWithZero = profile.FNameEntry.IsNameEndedWithZero
            _name.IsLenghtAsByte = profile.FNameEntry.IsLenghtAsByte
            _name.Write(writer, profile)
            If profile.FNameEntry.HasFlags Then
                writer.WriteInt32(_flags)
                If profile.FNameEntry.Has64BitFlags Then
                    writer.WriteInt32(_flags2)
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return _name.ToString()
        End Function
    End Class

End Namespace
