' Reads an enum property whose value is itself a name: two name indices in sequence, the enum type
' and then the value. Each one is wrapped in a name adapter from the tag's factory. Size, porting,
' name-index collection and writing all handle both names in that same order.
Imports System
Imports System.Collections.Generic
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectByteAsEnumPropertyAdapter8
        Inherits FObjectPropertyAdapterBase(Of INameAdapter)

        Private _enumType As INameAdapter

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' Base size plus the enum type's name index. This assumes ReadData has already set the
            ' enum type.
            Return MyBase.GetCalculatedLocalDataSize(profile) + _enumType.NameIndex.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Dim properties = New List(Of String)
            ' Ports the value's name index first and then the type's, returning the combined
            ' results of both.
            properties.AddRange(Value.NameIndex.Port(originalProfile, targetProfile))
            properties.AddRange(_enumType.NameIndex.Port(originalProfile, targetProfile))
            Return properties
        End Function

        Public Overrides ReadOnly Property TagType As String
            Get
                Return _enumType.ToString
            End Get
        End Property

        Public ReadOnly Property EnumType As INameAdapter
            Get
                Return _enumType
            End Get
        End Property

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim nameIndices = New List(Of UNameIndex)
            nameIndices.AddRange(MyBase.GetNameIndices(profile))
            ' Each name is added only when present, so a property that has not been read yields
            ' just the base's indices.
            If _enumType IsNot Nothing Then
                nameIndices.Add(_enumType.NameIndex)
            End If
            If _value IsNot Nothing Then
                nameIndices.Add(_value.NameIndex)
            End If
            Return nameIndices
        End Function

        Public Overrides Function ToString() As String
            ' The value and enum type are formatted through their adapters' ToString.
            Return String.Format("{0} {1}: {2} ({3})", Me.GetType().Name, _tag.Name, _value, _enumType)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Dim enumNameIndex = New UNameIndex
            enumNameIndex.Read(reader, profile)
            ' The enum type is read before the value, and WritePropertyData keeps the same order
            ' so that a round trip reproduces the layout.
            _enumType = _tag.AdapterFactory.CreateNameAdapter(enumNameIndex)

            Dim valueNameIndex = New UNameIndex
            valueNameIndex.Read(reader, profile)
            ' The value is a name adapter rather than a byte, so the stored value stays a name
            ' index.
            _value = _tag.AdapterFactory.CreateNameAdapter(valueNameIndex)
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _enumType.NameIndex.Write(writer, profile)
            _value.NameIndex.Write(writer, profile)
        End Sub
    End Class
End Namespace
