' Array whose elements are nested property collections, built from the tag's factory, class name
' and array item descriptor. Each element reads itself within the array's end offset, and one
' failed element makes the base discard the whole array.
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectObjectArrayPropertyAdapter
        Inherits FObjectArrayPropertyAdapterBase(Of ObjectItem)

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter, count As Int32)
            ' The type name "Object" gives a tag type such as "Array of objects (2 items)".
            MyBase.New(package, tag, count, "Object")
        End Sub

        Protected Overrides Function CreateItem(package As IPackageAdapter, tag As IFObjectPropertyTagAdapter) As ObjectItem
            Return New ObjectItem(package, tag.AdapterFactory, tag.ClassName, tag.ArrayItemObjectDescriptor)
        End Function

        Public Overrides ReadOnly Property IsStructure As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function TryReadItem(item As ObjectItem, reader As IUBinaryReader, profile As IPackageProfile, endOffset As Int64) As Boolean
            ' Bounds checking is left to the item, which rewinds the reader when it fails.
            Return item.TryReadData(reader, profile, endOffset)
        End Function
    End Class
End Namespace
