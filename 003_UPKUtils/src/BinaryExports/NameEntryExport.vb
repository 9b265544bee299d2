Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    ''' <summary>
    ''' Holds one name table entry, an integer index paired with an FString, and serializes it as a
    ''' 4-byte index followed by the string's own encoding. The size calculation, ReadData and
    ''' WriteData share that field order, and ToString shows the entry as "index: text".
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class NameEntryExport
        Inherits FileDataBase

        Private _index As Integer
        Private _value As FString

        Public Sub New()

        End Sub

        Public Sub New(index As Integer, value As FString)

            _index = index
            _value = value

        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property StringValue As String
            Get
                Return _value.ToString()
            End Get
        End Property

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long

            Return 4& + _value.GetCalculatedLocalDataSize(profile)

        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            _index = reader.ReadInt32(IODataType.Any)
            _value = New FString()
            _value.Read(reader, profile)

        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            writer.WriteInt32(_index)
            _value.Write(writer, profile)

        End Sub

        Public Overrides Function ToString() As String
            Return $"{_index}: {StringValue}"
        End Function

    End Class
End Namespace
