' A property tag in serialized object data: its name, class, type and data size, array item
' details, and the adapter factory used for values. TryRead parses a tag from a reader, given a
' profile and the object's end offset.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Adapters.Objects.Properties.Tags
    Public Interface IFObjectPropertyTagAdapter : Inherits IFileData
        ReadOnly Property Name As String
        ReadOnly Property ClassName As String
        ReadOnly Property IsUnknownName As Boolean
        ReadOnly Property Type As PropertyType
        ReadOnly Property TypeName As String
        ReadOnly Property PropertyDataSize As Integer
        ''' <summary>
        ''' HasPropertyDataSize accompanies PropertyDataSize, which UpdatePropertyDataSize can
        ''' change.
        ''' </summary>
        ReadOnly Property HasPropertyDataSize As Boolean
        ReadOnly Property IsProperty As Boolean
        ReadOnly Property ArrayItemType As ObjectDescriptors.ArrayItemType
        ReadOnly Property ArrayItemObjectDescriptor As ObjectDescriptors.IObjectDescriptor
        ReadOnly Property AdapterFactory As IAdapterFactory

        Sub UpdatePropertyDataSize(value As Integer)
        Function TryRead(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile, objectEndOffset As Long, throwErrors As Boolean) As Boolean
    End Interface

End Namespace
