' Reads, writes, sizes, builds and ports property tags in which both the name and the type are
' name-table indices. A tag starts with the property name. Unless that name is None, it continues
' with the type name, a 4-byte data size, a 4-byte array index and, for StructProperty, a struct
' name. The type name is parsed into PropertyType, with EnumProperty read as ByteProperty when the
' profile says so. TryReadData, WriteData and GetCalculatedLocalDataSize follow this same order,
' and the base class's TryRead drives reading.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Tags
Public Class FObjectPropertyTagAdapter
    Inherits FObjectPropertyTagAdapterBase

    Public Sub New(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor)
        Call MyBase.New(package, adapterFactory, className, objectDescriptor)
    End Sub

    ''' <summary>
    ''' Property name; None marks the end of a property list.
    ''' </summary>
    Private _name As INameAdapter
    ''' <summary>
    ''' Type name as stored, which may differ from _type when EnumProperty is read as ByteProperty.
    ''' </summary>
    Private _propTypeName As INameAdapter
    Private _arrayIndex As Integer
    ''' <summary>
    ''' Set only for StructProperty tags.
    ''' </summary>
    Private _structName As INameAdapter

    Public Overrides ReadOnly Property Name As String
        Get
            Return _name.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Example with 8-byte name indices: a StructProperty tag is 8 + 8 + 4 + 4 + 8 = 32 bytes, an
    ''' IntProperty tag is 24, and the None terminator is 8.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
        Dim dataSize As Long = _name.NameIndex.GetCalculatedLocalDataSize(profile)

        If _isProperty Then
            If _propTypeName IsNot Nothing Then dataSize += _propTypeName.NameIndex.GetCalculatedLocalDataSize(profile)
            dataSize += 4
            dataSize += 4
            If _type = PropertyType.StructProperty Then dataSize += _structName.NameIndex.GetCalculatedLocalDataSize(profile)
        End If

        Return dataSize
    End Function

    ''' <summary>
    ''' Builds a new tag whose type name is the PropertyType member name, looked up in the package
    ''' name table. Only NameProperty, StrProperty and IntProperty can be created.
    ''' </summary>
    Public Shared Function FromType(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor, ByVal name As String, ByVal propType As PropertyType, ByVal profile As IPackageProfile) As IFObjectPropertyTagAdapter
        If Not profile.Object.FPropertyTag.IsSupported Then
            Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)
        End If

        Dim adapter As New FObjectPropertyTagAdapter(package, adapterFactory, className, objectDescriptor)

        Dim nameIndex As UNameIndex = package.Names.GetUNameIndex(name)
        adapter._name = adapterFactory.CreateNameAdapter(nameIndex)

        Dim typeIndex As UNameIndex = package.Names.GetUNameIndex(propType.ToString())
        adapter._propTypeName = adapterFactory.CreateNameAdapter(typeIndex)

        adapter._type = propType
        adapter._isProperty = True

        If propType = PropertyType.NameProperty Then
            adapter._propertyDataSize = 8
            adapter._arrayIndex = 0
        ElseIf propType = PropertyType.StrProperty Then
            adapter._propertyDataSize = 4
            adapter._arrayIndex = 0
        ElseIf propType = PropertyType.IntProperty Then
            adapter._propertyDataSize = 4
            adapter._arrayIndex = 0
        Else
            Throw New NotSupportedException(String.Format("Property tag of type '{0}' creation not implemented", propType))
        End If

        Return adapter
    End Function

    ''' <summary>
    ''' Collects every name index the tag refers to, skipping those not set, e.g. only the name for
    ''' a terminator.
    ''' </summary>
    Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
        Dim indices As New List(Of UNameIndex)

        If _name IsNot Nothing Then indices.Add(_name.NameIndex)
        If _propTypeName IsNot Nothing Then indices.Add(_propTypeName.NameIndex)
        If _structName IsNot Nothing Then indices.Add(_structName.NameIndex)

        Return indices
    End Function

    ''' <summary>
    ''' Only EnumProperty tags are checked. The profile flag that turns them into ByteProperty must
    ''' match between the two profiles, or a message is returned. Nothing in the tag is changed.
    ''' </summary>
    Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
        If _isProperty AndAlso _propTypeName.ToString() = "EnumProperty" Then
            Dim originalPropTag As IFPropertyTagProfile = originalProfile.Object.FPropertyTag
            Dim targetPropTag As IFPropertyTagProfile = targetProfile.Object.FPropertyTag

            ' Cannot perform the conversion automatically because the serialized data of EnumProperty 
            ' refers to EnumName object which must be created manually by the user or we can add a switch
            ' which allows creating EnumName objects automatically.
            ' See the comment for this switch for details.

            If originalPropTag.IsBytePropertyNamedEnumProperty <> targetPropTag.IsBytePropertyNamedEnumProperty Then
                Return {String.Format("Cannot convert IsByteUsedForEnumProperty from {0} to {1}", originalPropTag.IsBytePropertyNamedEnumProperty, targetPropTag.IsBytePropertyNamedEnumProperty)}
            End If
        End If

        Return {}
    End Function

    ''' <summary>
    ''' When errors are not thrown, each name index and the size pair is guarded by an 8-byte
    ''' CanRead check. An invalid name index or an unknown type name returns False, so TryRead
    ''' rewinds.
    ''' </summary>
    Protected Overrides Function TryReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal endOffset? As Long, ByVal throwErrors As Boolean) As Boolean
        If Not profile.Object.FPropertyTag.IsSupported Then Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)
        If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False

        Dim nameIndex As New UNameIndex()
        nameIndex.Read(reader, profile)
        _name = _adapterFactory.CreateNameAdapter(nameIndex)
        If Not throwErrors AndAlso Not _name.GetIsValid() Then Return False

        ' None ends the list; nothing further is read for it.
        If _name.IsNone Then
            _isProperty = False
            Return True
        End If

        If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False
        Dim typeIndex As New UNameIndex()
        typeIndex.Read(reader, profile)
        _propTypeName = _adapterFactory.CreateNameAdapter(typeIndex)
        If Not throwErrors AndAlso Not _propTypeName.GetIsValid() Then Return False

        ' With the profile flag set, an EnumProperty type name reads as ByteProperty, while
        ' _propTypeName keeps the stored text for writing.
        If profile.Object.FPropertyTag.IsBytePropertyNamedEnumProperty AndAlso _propTypeName.ToString() = "EnumProperty" Then
            _type = PropertyType.ByteProperty
        Else
            ' Enum.TryParse without ignoreCase needs an exact PropertyType member name.
            If Not [Enum].TryParse(_propTypeName.ToString(), _type) Then
                If throwErrors Then Throw New InvalidOperationException(String.Format("FObjectPropertyTag: Unknown object property type {0}", _propTypeName))
                Return False
            End If
        End If

        If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False
        _propertyDataSize = reader.ReadInt32(IODataType.Any)
        _arrayIndex = reader.ReadInt32(IODataType.Any)

        If _type = PropertyType.StructProperty Then
            If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False
            Dim structIndex As New UNameIndex()
            structIndex.Read(reader, profile)
            _structName = _adapterFactory.CreateNameAdapter(structIndex)
            If Not throwErrors AndAlso Not _structName.GetIsValid() Then Return False
        End If

        ' Called after the struct name is read so that it can become the type name; for other
        ' types, only the descriptor lookup by property name matters.
        Init(_name?.ToString(), _type, _structName?.ToString())

        _isProperty = True

        Return True
    End Function

    ''' <summary>
    ''' Writes in read order; the terminator is only its name index.
    ''' </summary>
    Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
        If Not profile.Object.FPropertyTag.IsSupported Then Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)
        _name.NameIndex.Write(writer, profile)
        If Not _isProperty Then Return
        _propTypeName.NameIndex.Write(writer, profile)
        writer.WriteInt32(_propertyDataSize)
        writer.WriteInt32(_arrayIndex)
        If _type = PropertyType.StructProperty Then
            _structName.NameIndex.Write(writer, profile)
        End If
    End Sub

    ''' <summary>
    ''' Resets fields after a failed TryRead; _type is left for TryReadData to overwrite.
    ''' </summary>
    Protected Overrides Sub Clear()
        _name = Nothing
        _propTypeName = Nothing
        _propertyDataSize = Nothing
        _arrayIndex = Nothing
        _structName = Nothing
    End Sub
End Class
End Namespace
