' Holds a property whose payload is one 32-bit Integer. ReadData fills the value after the tag is
' read, and WritePropertyData writes it back after the tag on output.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectIntPropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of Integer)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Sets the value directly without touching the tag's PropertyDataSize, which is correct
        ''' only because an Int32 payload never changes width.
        ''' </summary>
        Public Sub UpdateIntValue(value As Integer)
            _value = value
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadInt32(IO.IODataType.Any)
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteInt32(_value)
        End Sub
    End Class
End Namespace
