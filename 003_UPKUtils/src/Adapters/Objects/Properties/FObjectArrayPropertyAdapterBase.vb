' Generic base for arrays whose payload is parsed into typed items; subclasses supply how to
' create an item and how to read it within a bound. TryReadData reads up to the stored count of
' items, between the position after the count and the end set by the tag's data size. On any
' failure it empties the array and leaves the reader just past the count. Porting, offset records,
' name indices and object references are gathered over all items, and UpdateSize rewrites the tag
' size from the items' calculated sizes.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public MustInherit Class FObjectArrayPropertyAdapterBase(Of TItem As FileDataBase)
        Inherits FObjectArrayPropertyAdapter

        Private ReadOnly _itemTypeName As String
        ''' <summary>
        ''' Stays Nothing until a read is attempted, and becomes an empty array after a failed read.
        ''' </summary>
        Private _items As IEnumerable(Of TItem)

        Public MustOverride ReadOnly Property IsStructure As Boolean
        Protected MustOverride Function CreateItem(package As IPackageAdapter, tag As IFObjectPropertyTagAdapter) As TItem
        Protected MustOverride Function TryReadItem(item As TItem, reader As IUBinaryReader, profile As IPackageProfile, endOffset As Int64) As Boolean

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter, count As Int32, itemTypeName As String)
            MyBase.New(package, tag, count)
            _itemTypeName = itemTypeName
        End Sub

        Public ReadOnly Property Items As IEnumerable(Of TItem)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property ItemTypeName As String
            Get
                Return _itemTypeName
            End Get
        End Property

        Public Overrides ReadOnly Property TagType As String
            Get
                If String.IsNullOrEmpty(_itemTypeName) Then
                    ' Produces text such as "Array of ints (3 items)" for an item type name "Int"
                    ' and a count of 3.
                    Return String.Format("Array ({0} items)", _count)
                Else
                    Return String.Format("Array of {0}s ({1} items)", _itemTypeName.ToLower, _count)
                End If
            End Get
        End Property

        Public Function TryReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile) As Boolean
            '' The offset at the beginning of the property contents (including array count in case of a collection).
            Dim startOffset = reader.Position - 4I
            '' The offset at the end of the property contents.
            Dim endOffset = startOffset + _tag.PropertyDataSize

            Dim result = True

            Dim items = New List(Of TItem)

            For i = 0 To _count - 1
                Dim item = CreateItem(_package, _tag)
                If Not TryReadItem(item, reader, profile, endOffset) Then
                    result = False
                    Exit For
                End If

                items.Add(item)
                ' Reaching the end before the last item means the count and the byte size
                ' disagree, so the whole read is treated as failed.
                If reader.Position = endOffset AndAlso i <> _count - 1 Then
                    result = False
                    Exit For
                End If
            Next

            _items = items

            If result Then
                EndRead(startOffset, endOffset, profile)
            Else
                ' Falls back to an empty array: the count is zeroed and the reader is rewound to
                ' just after the count, so whatever reads next starts there.
                _count = 0
                _items = {}
                reader.Seek(startOffset + 4I, SeekOrigin.Begin)
            End If

            Return result
        End Function

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            If _items Is Nothing Then Return {}

            ' Items are ported first and the size is recomputed afterwards, so the tag reflects
            ' items that grew or shrank under the target profile.
            Dim properties = _items.SelectMany(Function(x) x.Port(originalProfile, targetProfile)).ToArray

            UpdateSize(targetProfile)

            Return properties
        End Function

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return _items.SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim nameIndices = New List(Of UNameIndex)
            nameIndices.AddRange(MyBase.GetNameIndices(profile))
            nameIndices.AddRange(_items.SelectMany(Function(x) x.GetNameIndices(profile)).ToArray)
            Return nameIndices
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return _items.SelectMany(Function(x) x.GetObjectReferences(profile)).ToArray
        End Function

        Public Sub UpdateSize(profile As IPackageProfile)
            Dim itemSize = _items.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
            ' Adds 4 bytes for the count to the summed item sizes. For example, three 8-byte items
            ' give 28.
            _tag.UpdatePropertyDataSize(CInt(4I + itemSize))
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            TryReadData(reader, profile)
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            ' Writes the count and then each item in order. This relies on _items holding at least
            ' _count entries, which a successful read or the failure reset to a count of 0
            ' provides.
            writer.WriteInt32(_count)

            For i = 0 To _count - 1
                _items(i).Write(writer, profile)
            Next
        End Sub
    End Class
End Namespace
