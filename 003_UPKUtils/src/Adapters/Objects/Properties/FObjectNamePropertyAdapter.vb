' Holds a property whose payload is a name-table reference. The value is read as a UNameIndex and
' wrapped in an adapter by the tag's factory. Port and GetNameIndices forward to that index, so
' porting and name-table gathering see the value as well as the tag.
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectNamePropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of INameAdapter)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return Value.NameIndex.Port(originalProfile, targetProfile)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' The raw index is read first so the factory receives a complete UNameIndex to wrap.
            Dim nameIndex As UNameIndex = New UNameIndex()
            nameIndex.Read(reader, profile)
            _value = _tag.AdapterFactory.CreateNameAdapter(nameIndex)
        End Sub

        ''' <summary>
        ''' The result holds the tag's own name indices, then the value's index, so a name-table
        ''' rebuild keeps the property's name and the name stored in its value.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim indices As List(Of UNameIndex) = New List(Of UNameIndex)()
            indices.AddRange(MyBase.GetNameIndices(profile))
            indices.Add(_value.NameIndex)
            Return indices
        End Function

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.NameIndex.Write(writer, profile)
        End Sub
    End Class
End Namespace
