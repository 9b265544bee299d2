' Holds a struct-typed property as an opaque byte block whose length comes from the tag. It marks
' itself unsupported and writes the bytes back unchanged.
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectStructPropertyAdapter
        Inherits FObjectPropertyAdapterBase

        Private _value As Byte()

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public ReadOnly Property ValueAsBytes As Byte()
            Get
                Return _value
            End Get
        End Property

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' Reads exactly PropertyDataSize bytes, so the tag must already be read and its size
            ' must be right.
            _value = reader.ReadBytes(_tag.PropertyDataSize)
        End Sub

        Public Overrides ReadOnly Property IsSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{Me.GetType().Name} {_tag} (not implemented)"
        End Function

        ''' <summary>
        ''' Writes back the same bytes that were read, without regard to the profile.
        ''' </summary>
        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteBytes(_value)
        End Sub
    End Class
End Namespace
