' Holds a property whose payload is one unsigned 64-bit integer. ReadData and WritePropertyData
' read and write it directly after the tag.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectUInt64PropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of UInt64)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Sets the value directly and leaves the tag's PropertyDataSize alone, since a UInt64
        ''' payload has a fixed width.
        ''' </summary>
        Public Sub UpdateIntValue(value As UInt64)
            _value = value
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadUInt64()
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteUInt64(_value)
        End Sub
    End Class
End Namespace
