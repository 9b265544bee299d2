' Array of items that each occupy a known number of bytes and are built by a supplied factory.
' Before each item is read, the code checks that a whole item still fits before the array's end
' offset. If it does not, the base treats the array as unreadable.
Imports System
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectFixedSizeArrayPropertyAdapter(Of TItem As FileDataBase)
        Inherits FObjectArrayPropertyAdapterBase(Of TItem)

        Private ReadOnly _createItem As Func(Of TItem)
        Private ReadOnly _itemSize As Int32

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter, count As Int32, itemSize As Int32, itemTypeName As String, createItem As Func(Of TItem))
            MyBase.New(package, tag, count, itemTypeName)

            If createItem Is Nothing Then Throw New ArgumentNullException(NameOf(createItem))

            _createItem = createItem
            _itemSize = itemSize
        End Sub

        Protected Overrides Function CreateItem(package As IPackageAdapter, tag As IFObjectPropertyTagAdapter) As TItem
            ' Ignores the package and tag; each item comes from the factory given to the
            ' constructor.
            Return _createItem.Invoke()
        End Function

        Public Overrides ReadOnly Property IsStructure As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function TryReadItem(item As TItem, reader As IUBinaryReader, profile As IPackageProfile, endOffset As Int64) As Boolean
            ' Example: at position 120, with an item size of 8 and an end of 124, the item would
            ' reach 128, so reading stops with failure.
            If reader.Position + _itemSize > endOffset Then
                Return False
            End If

            item.Read(reader, profile)

            Return True
        End Function
    End Class
End Namespace
