' Holds a fixed-length run of raw bytes as one array item: the length is set at construction,
' ReadData pulls exactly that many bytes, and WriteData emits whatever array is currently held.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Arrays
    Public Class ByteArray
        Inherits FileDataBase

        ''' <summary>
        ''' The byte count fixed at construction, which is also reported as the calculated size
        ''' whatever the held array contains.
        ''' </summary>
        Private ReadOnly _size As Int32
        Private _value() As Byte

        Public Sub New(size As Int32)
            _size = size
        End Sub

        Public ReadOnly Property ValueAsBytes As Byte()
            Get
                Return _value
            End Get
        End Property

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadBytes(_size)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteBytes(_value)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _size
        End Function
    End Class
End Namespace
