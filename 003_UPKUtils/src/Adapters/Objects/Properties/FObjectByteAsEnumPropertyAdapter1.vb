' Reads a byte property that carries an enum type name: first a name index naming the type, then a
' single byte value. The type name feeds TagType, name-index collection and the size calculation.
' It is written back ahead of the byte, in the same order it was read.
Imports System
Imports System.Collections.Generic
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectByteAsEnumPropertyAdapter1
        Inherits FObjectPropertyAdapterBase(Of Byte)

        Private _enumType As INameAdapter

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' Adds the encoded size of the enum type's name index to the base size. This needs
            ' ReadData to have set the enum type.
            Return MyBase.GetCalculatedLocalDataSize(profile) + _enumType.NameIndex.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim nameIndices = New List(Of UNameIndex)
            nameIndices.AddRange(MyBase.GetNameIndices(profile))
            ' Guards against a property that has not been read yet, when no enum type exists.
            If _enumType IsNot Nothing Then
                nameIndices.Add(_enumType.NameIndex)
            End If
            Return nameIndices
        End Function

        Public Overrides ReadOnly Property TagType As String
            Get
                ' Gives Nothing until the property has been read.
                Return _enumType?.ToString
            End Get
        End Property

        Public ReadOnly Property EnumType As INameAdapter
            Get
                Return _enumType
            End Get
        End Property

        ''' <summary>
        ''' Changes only the byte; the enum type stays as it was read.
        ''' </summary>
        Public Sub UpdateByteValue(ByVal value As Byte)
            _value = value
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}: {2} ({3})", Me.GetType().Name, _tag.Name, _value, _enumType)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Dim enumNameIndex = New UNameIndex
            enumNameIndex.Read(reader, profile)
            ' The type name is read before the byte, matching the order used by WritePropertyData.
            _enumType = _tag.AdapterFactory.CreateNameAdapter(enumNameIndex)

            _value = reader.ReadByte
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _enumType.NameIndex.Write(writer, profile)
            writer.WriteByte(_value)
        End Sub
    End Class
End Namespace
