' Holds a property whose payload is one Single. ReadData fills the value from the stream after the
' tag. WritePropertyData writes it back once the base class has written the tag.
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectFloatPropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of Single)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Replaces the value directly and leaves the tag's PropertyDataSize unchanged, because a
        ''' Single has a fixed width and the recorded size stays correct.
        ''' </summary>
        Public Sub UpdateFloatValue(value As Single)
            _value = value
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadSingle()
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteSingle(_value)
        End Sub
    End Class
End Namespace
