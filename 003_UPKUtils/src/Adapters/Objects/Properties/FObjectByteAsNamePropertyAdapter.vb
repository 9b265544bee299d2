' Reads a byte property whose value is stored as a single name index, wrapped in a name adapter
' from the tag's factory. Porting, name-index collection and writing all go through that adapter's
' index, so each of them depends on ReadData having run.
Imports System
Imports System.Collections.Generic
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectByteAsNamePropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of INameAdapter)

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return Value.NameIndex.Port(originalProfile, targetProfile)
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim nameIndices = New List(Of UNameIndex)
            nameIndices.AddRange(MyBase.GetNameIndices(profile))
            ' Added after the base's indices, so the list holds the base entries followed by this
            ' value's name.
            nameIndices.Add(_value.NameIndex)
            Return nameIndices
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim nameIndex = New UNameIndex
            nameIndex.Read(reader, profile)

            ' The adapter holds the parsed index that later writing and porting use.
            _value = _tag.AdapterFactory.CreateNameAdapter(nameIndex)
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _value.NameIndex.Write(writer, profile)
        End Sub
    End Class
End Namespace
