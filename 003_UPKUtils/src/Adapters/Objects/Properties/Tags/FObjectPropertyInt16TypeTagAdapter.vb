' Reads, writes, sizes, builds and ports property tags whose type is stored as a 16-bit code
' holding the PropertyType value plus one, with 0 marking the end of a property list. The active
' profile decides four things: whether opaque bytes precede the code, whether a 16-bit property
' code follows it, which types are nameless, and whether opaque bytes follow the array index.
' Nameless tags take their name from NamelessPropertyConverter and a fixed data size. Named tags
' carry a name index, a data size and an array index. TryReadData, WriteData and
' GetCalculatedLocalDataSize must keep the same field order and stop at the same points.
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Tags
Public Class FObjectPropertyInt16TypeTagAdapter
    Inherits FObjectPropertyTagAdapterBase

    Public Sub New(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor)
        Call MyBase.New(package, adapterFactory, className, objectDescriptor)
    End Sub

    ''' <summary>
    ''' Opaque bytes read before the type code and written back unchanged; set only when the profile
    ''' declares such bytes.
    ''' </summary>
    Private _beforeTypeCodeBytes() As Byte

    ''' <summary>
    ''' Named tags keep their name here, while nameless tags and end markers use _nameString
    ''' instead; Name returns the adapter's text when the adapter is set and the string otherwise.
    ''' </summary>
    Private _nameAdapter As INameAdapter
    Private _nameString As String

    Private _arrayIndex As Integer
    Private _afterArrayIndexBytes As Byte()

    Private _isNamelessProperty As Boolean
    ''' <summary>
    ''' Raw type code as stored: 0 is the end marker, and any other value is the PropertyType value
    ''' plus one.
    ''' </summary>
    Private _typeInt16 As Int16
    Private _propertyCode As UInt16
    ''' <summary>
    ''' Set when a nameless tag's code had no mapping, so its name is the hex placeholder from
    ''' NamelessPropertyConverter.GetName.
    ''' </summary>
    Private _isUnknownName As Boolean

    Public Overrides ReadOnly Property Name As String
        Get
            If _nameAdapter Is Nothing Then
                Return _nameString
            Else
                Return _nameAdapter.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property HasPropertyDataSize As Boolean
        Get
            Return Not _isNamelessProperty
        End Get
    End Property

    Public Overrides ReadOnly Property IsUnknownName As Boolean
        Get
            Return _isUnknownName
        End Get
    End Property

    Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
        If _nameAdapter Is Nothing Then Return {}
        Return {_nameAdapter.NameIndex}
    End Function

    ''' <summary>
    ''' Mirrors WriteData: 2 bytes for the type code plus any leading opaque bytes. Only for a
    ''' non-zero code does it add the optional property code, and for named tags the name index. For
    ''' real properties it then adds 4 bytes of data size, 4 of array index and any trailing bytes.
    ''' Example: a named IntProperty with no property code or extra bytes and an 8-byte name index
    ''' gives 2 + 8 + 4 + 4 = 18.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
        Dim dataSize As Long = 2

        dataSize += profile.Object.FPropertyTag.ByteCountBeforeTypeCode

        ' A zero code is the end marker, which is only the 2-byte code plus any leading bytes.
        If _typeInt16 > 0 Then
            If profile.Object.FPropertyTag.HasPropertyCode Then
                dataSize += 2
            End If

            If Not _isNamelessProperty Then
                dataSize += _nameAdapter.NameIndex.GetCalculatedLocalDataSize(profile)

                If _isProperty Then
                    dataSize += 4
                    dataSize += 4
                    dataSize += profile.Object.FPropertyTag.ByteCountAfterArrayIndex
                End If
            End If
        End If

        Return dataSize
    End Function

    ''' <summary>
    ''' Builds a new tag for writing. Profiles with opaque bytes around the tag are refused, since
    ''' there is nothing to fill those bytes with. Named tags can only be NameProperty, StrProperty
    ''' or IntProperty.
    ''' </summary>
    Public Shared Function FromType(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor, ByVal name As String, ByVal propType As PropertyType, ByVal profile As IPackageProfile) As IFObjectPropertyTagAdapter
        If Not profile.Object.FPropertyTag.IsSupported Then
            Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)
        End If

        If profile.Object.FPropertyTag.ByteCountBeforeTypeCode > 0 Then
            Throw New NotSupportedException(String.Format("Property tag creation not supported for package v{0}", profile.Id))
        End If

        If profile.Object.FPropertyTag.ByteCountAfterArrayIndex > 0 Then
            Throw New NotSupportedException(String.Format("Property tag creation not supported for package v{0}", profile.Id))
        End If

        Dim adapter As New FObjectPropertyInt16TypeTagAdapter(package, adapterFactory, className, objectDescriptor)
        ' Stores the offset form that TryReadData expects, e.g. a type value of 2 becomes code 3.
        adapter._typeInt16 = CShort(propType + 1)
        adapter._type = propType

        If profile.Object.FPropertyTag.HasPropertyCode Then
            ' Looked up for named types too when the profile has property codes, so the name must
            ' exist in the nameless mapping or GetCode throws.
            adapter._propertyCode = NamelessPropertyConverter.GetCode(name, className, objectDescriptor, profile)
        End If

        If profile.Object.FPropertyTag.NamelessPropertyTypes.Contains(propType) Then
            adapter._isNamelessProperty = True
            adapter._propertyDataSize = NamelessPropertyConverter.GetDataSize(propType)
        Else
            adapter._isNamelessProperty = False

            Dim nameIndex As UNameIndex = package.Names.GetUNameIndex(name)
            adapter._nameAdapter = adapterFactory.CreateNameAdapter(nameIndex)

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
        End If

        adapter._isProperty = True

        Return adapter
    End Function

    ''' <summary>
    ''' Adapts the tag in place to the target profile's layout. It returns messages for what cannot
    ''' be converted, or an empty sequence on success. When a message is returned, the nameless flag
    ''' and the property code have already been changed for the target.
    ''' </summary>
    Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
        If targetProfile.Object.FPropertyTag.ByteCountBeforeTypeCode > 0 Then Throw New NotSupportedException(String.Format("Porting property tag not supported for package v{0}", targetProfile.Id))
        If targetProfile.Object.FPropertyTag.ByteCountAfterArrayIndex > 0 Then Throw New NotSupportedException(String.Format("Porting property tag not supported for package v{0}", targetProfile.Id))

        Dim originalPropTag As IFPropertyTagProfile = originalProfile.Object.FPropertyTag
        Dim targetPropTag As IFPropertyTagProfile = targetProfile.Object.FPropertyTag
        Dim isNamelessWasTrue As Boolean = _isNamelessProperty

        ' Nameless status depends on the profile, so the same type may switch between nameless and
        ' named.
        _isNamelessProperty = targetPropTag.NamelessPropertyTypes.Contains(_type)

        If targetPropTag.HasPropertyCode Then
            If _isNamelessProperty Then
                _propertyCode = NamelessPropertyConverter.GetCode(Name, _className, _objectDescriptor, targetProfile)
            Else
                ' Named tags in a profile with property codes get code 0.
                _propertyCode = 0
            End If
        End If

        If isNamelessWasTrue <> _isNamelessProperty Then
            ' Becoming nameless: the name moves from the adapter into _nameString. A tag that is
            ' not a real property is turned into the end marker by setting its code to 0.
            If _isNamelessProperty Then
                If _isProperty Then
                    _nameString = _nameAdapter.ToString()
                    _isUnknownName = False
                    Init(_nameString, _type, Nothing)
                Else
                    _typeInt16 = 0
                    _nameString = UConstants.None
                End If
                _nameAdapter = Nothing
            Else
                If _isProperty Then
                    ' A placeholder hex name cannot become a name-table entry, so porting stops
                    ' with a message giving the code as eight uppercase hex digits.
                    If _isUnknownName Then
                        Dim propCode As String = String.Format("{0:x8}", _propertyCode).ToUpper()
                        Return {String.Format("Nameless property mapping for Code 0x{0} not found in ObjectDescriptor.xml", propCode)}
                    End If

                    ' Becoming named requires the name to be in the package name table already; it
                    ' is not added here.
                    If Not _package.Names.HasName(_nameString) Then Return {String.Format("Name {0} was not found in the name table.", _nameString)}
                    Dim nameIndex As UNameIndex = _package.Names.GetUNameIndex(_nameString)
                    _nameAdapter = _adapterFactory.CreateNameAdapter(nameIndex)
                    Init(_nameAdapter.ToString(), _type, Nothing)
                End If
                ' Cleared so that Name reads from the new name adapter.
                _nameString = Nothing
            End If
        End If

        Return {}
    End Function

    ''' <summary>
    ''' Reads in the same order WriteData writes. With throwErrors false, each field is guarded by
    ''' CanRead against endOffset, and invalid values return False so TryRead can rewind. With
    ''' throwErrors true, a bad type code throws instead.
    ''' </summary>
    Protected Overrides Function TryReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal endOffset? As Long, ByVal throwErrors As Boolean) As Boolean
        If Not profile.Object.FPropertyTag.IsSupported Then Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)
        If Not throwErrors AndAlso Not CanRead(reader, 2, endOffset) Then Return False
        If profile.Object.FPropertyTag.ByteCountBeforeTypeCode > 0 Then
            _beforeTypeCodeBytes = reader.ReadBytes(profile.Object.FPropertyTag.ByteCountBeforeTypeCode)
        End If

        _typeInt16 = reader.ReadInt16()

        ' End marker: no further fields follow.
        If _typeInt16 = 0 Then
            _nameString = UConstants.None
            _isProperty = False
            Return True
        End If

        ' Select Case takes the first match, so raw code 16 (index 15) maps to ObjectProperty
        ' rather than to the enum member with value 15. Other indices from 0 to 16 are cast
        ' directly, e.g. raw code 3 gives value 2. Raw codes outside 1 to 17 are rejected.
        Select Case _typeInt16 - 1
            Case 15 : _type = PropertyType.ObjectProperty
            Case 0 To 16 : _type = CType(_typeInt16 - 1, PropertyType)
            Case Else
                If throwErrors Then
                    Throw New InvalidOperationException(String.Format("Invalid property type index {0}", _typeInt16))
                End If
                Return False
        End Select

        _isNamelessProperty = profile.Object.FPropertyTag.NamelessPropertyTypes.Contains(_type)

        If profile.Object.FPropertyTag.HasPropertyCode Then
            If Not throwErrors AndAlso Not CanRead(reader, 2, endOffset) Then Return False
            _propertyCode = reader.ReadUInt16()
        End If

        ' Nameless tags end after the property code. When the profile has no property codes, no
        ' name is resolved and Init is not called.
        If _isNamelessProperty Then
            If profile.Object.FPropertyTag.HasPropertyCode Then
                _nameString = NamelessPropertyConverter.GetName(_propertyCode, _objectDescriptor, profile)
                ' GetName falls back to a "0x"-prefixed hex string when the code is unmapped,
                ' which this prefix check detects.
                _isUnknownName = _nameString.StartsWith("0x")
                Init(_nameString, _type, Nothing)
            End If

            _propertyDataSize = NamelessPropertyConverter.GetDataSize(_type)

            ' Strings have no fixed size, so the leading 4-byte count is peeked and the reader
            ' moved back so the value reader still sees it. A count of 10 gives a data size of 14.
            If _type = PropertyType.StrProperty Then
                _propertyDataSize = 4 + reader.ReadInt32(IODataType.Any)
                reader.Seek(-4, SeekOrigin.Current)
            End If

            _isProperty = True

            Return True
        End If

        ' Named tag: 8 bytes are required before the name index is read.
        If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False
        Dim nameIndex As New UNameIndex()
        nameIndex.Read(reader, profile)
        _nameAdapter = _adapterFactory.CreateNameAdapter(nameIndex)
        If Not throwErrors AndAlso Not _nameAdapter.GetIsValid() Then Return False

        ' A None name ends the list; the data size and array index are neither read here nor
        ' written by WriteData.
        If _nameAdapter.IsNone Then
            Return True
        End If

        ' Covers the 4-byte data size and the 4-byte array index.
        If Not throwErrors AndAlso Not CanRead(reader, 8, endOffset) Then Return False
        Init(_nameAdapter.ToString(), _type, Nothing)
        _propertyDataSize = reader.ReadInt32(IODataType.Any)
        _arrayIndex = reader.ReadInt32(IODataType.Any)

        If profile.Object.FPropertyTag.ByteCountAfterArrayIndex > 0 Then
            _afterArrayIndexBytes = reader.ReadBytes(profile.Object.FPropertyTag.ByteCountAfterArrayIndex)
        End If

        _isProperty = True

        Return True
    End Function

    ''' <summary>
    ''' Writes fields in the order TryReadData reads them and stops at the same points: after a zero
    ''' code, after the property code for nameless tags, and after a None name index.
    ''' </summary>
    Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
        If Not profile.Object.FPropertyTag.IsSupported Then Throw New NotSupportedException(profile.Object.FPropertyTag.UnsupportedProfileMessage)

        If profile.Object.FPropertyTag.ByteCountBeforeTypeCode > 0 Then
            writer.WriteBytes(_beforeTypeCodeBytes)
        End If

        writer.WriteInt16(_typeInt16)

        If _typeInt16 = 0 Then Return

        If profile.Object.FPropertyTag.HasPropertyCode Then
            writer.WriteUInt16(_propertyCode)
        End If

        If _isNamelessProperty Then
            Return
        End If

        _nameAdapter.NameIndex.Write(writer, profile)

        If _nameAdapter.IsNone Then
            Return
        End If

        writer.WriteInt32(_propertyDataSize)
        writer.WriteInt32(_arrayIndex)

        If profile.Object.FPropertyTag.ByteCountAfterArrayIndex > 0 Then
            writer.WriteBytes(_afterArrayIndexBytes)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the enum-derived type name for delegate and interface properties with fixed names.
    ''' </summary>
    Protected Overrides Sub Init(ByVal propertyName As String, ByVal type As PropertyType, ByVal structName As String)
        MyBase.Init(propertyName, type, structName)

        If _type = PropertyType.DelegateProperty Then
            _typeName = "ObjectNCRProperty"
        End If

        If _type = PropertyType.InterfaceProperty Then
            _typeName = "Guid"
        End If
    End Sub

    ''' <summary>
    ''' Resets the fields this class reads after a failed TryRead; the base class clears the type
    ''' name and descriptors itself.
    ''' </summary>
    Protected Overrides Sub Clear()
        _typeInt16 = 0
        _nameString = Nothing
        _type = PropertyType.ByteProperty
        _isNamelessProperty = False
        _isUnknownName = False
        _propertyDataSize = Nothing
        _nameAdapter = Nothing
        _propertyDataSize = Nothing
        _arrayIndex = Nothing
        _beforeTypeCodeBytes = Nothing
        _afterArrayIndexBytes = Nothing
    End Sub

End Class
End Namespace
