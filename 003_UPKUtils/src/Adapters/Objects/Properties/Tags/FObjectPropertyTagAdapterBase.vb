' Holds the state and reading logic shared by both property tag formats. That state is the
' package, factory, class name, optional object descriptor, data size, type, type name and
' property flag. Derived classes implement TryReadData, WriteData and Clear. TryRead wraps
' TryReadData, checks that the declared data size is valid and fits before the object's end, and
' on failure clears state and rewinds the reader. Derived readers call Init once the name and type
' are known, and Init resolves the property descriptor and the displayed type name.
Imports System.IO
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Tags
Public MustInherit Class FObjectPropertyTagAdapterBase
    Inherits FileDataBase
    Implements IFObjectPropertyTagAdapter

    Protected ReadOnly _package As IPackageAdapter
    Protected ReadOnly _adapterFactory As IAdapterFactory
    Protected ReadOnly _className As String
    Protected ReadOnly _objectDescriptor As IObjectDescriptor
    Protected ReadOnly _profile As IPackageProfile
    ''' <summary>
    ''' Found by property name in the object descriptor during Init; Nothing when there is no object
    ''' descriptor or no such property.
    ''' </summary>
    Protected _descriptor As IPropertyDescriptor
    Protected _arrayItemObjectDescriptor As IObjectDescriptor

    ''' <summary>
    ''' Byte count of the property value that follows the tag, not of the tag itself.
    ''' </summary>
    Protected _propertyDataSize As Integer
    Protected _type As PropertyType
    Protected _typeName As String
    ''' <summary>
    ''' True for a real property tag and False for a list terminator.
    ''' </summary>
    Protected _isProperty As Boolean

    Public MustOverride ReadOnly Property Name As String Implements IFObjectPropertyTagAdapter.Name

    Protected MustOverride Sub Clear()
    Protected MustOverride Function TryReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal endOffset? As Long, ByVal throwErrors As Boolean) As Boolean

    ''' <summary>
    ''' objectDescriptor may be Nothing, in which case Init skips the descriptor lookup.
    ''' </summary>
    Public Sub New(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor)
        If package Is Nothing Then
            Throw New ArgumentNullException("package")
        End If
        If adapterFactory Is Nothing Then
            Throw New ArgumentNullException("adapterFactory")
        End If
        If String.IsNullOrEmpty(className) Then
            Throw New ArgumentNullException("className")
        End If

        _package = package
        _adapterFactory = adapterFactory
        _profile = _package.Profile
        _className = className
        _objectDescriptor = objectDescriptor
    End Sub

    Public ReadOnly Property ClassName As String Implements IFObjectPropertyTagAdapter.ClassName
        Get
            Return _className
        End Get
    End Property

    Public ReadOnly Property Type As PropertyType Implements IFObjectPropertyTagAdapter.Type
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IFObjectPropertyTagAdapter.TypeName
        Get
            Return _typeName
        End Get
    End Property

    Public ReadOnly Property PropertyDataSize As Integer Implements IFObjectPropertyTagAdapter.PropertyDataSize
        Get
            Return _propertyDataSize
        End Get
    End Property

    Public Overridable ReadOnly Property HasPropertyDataSize As Boolean Implements IFObjectPropertyTagAdapter.HasPropertyDataSize
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsProperty As Boolean Implements IFObjectPropertyTagAdapter.IsProperty
        Get
            Return _isProperty
        End Get
    End Property

    Public Overridable ReadOnly Property IsUnknownName As Boolean Implements IFObjectPropertyTagAdapter.IsUnknownName
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ArrayItemType As ArrayItemType Implements IFObjectPropertyTagAdapter.ArrayItemType
        Get
            If _descriptor Is Nothing Then Return ArrayItemType.Unknown
            Return _descriptor.ArrayItemType
        End Get
    End Property

    ''' <summary>
    ''' If property is array of objects returns ObjectDescriptor which defines the array item.
    ''' </summary>
    Public ReadOnly Property ArrayItemObjectDescriptor As IObjectDescriptor Implements IFObjectPropertyTagAdapter.ArrayItemObjectDescriptor
        Get
            Return _arrayItemObjectDescriptor
        End Get
    End Property

    Public ReadOnly Property AdapterFactory As IAdapterFactory Implements IFObjectPropertyTagAdapter.AdapterFactory
        Get
            Return _adapterFactory
        End Get
    End Property

    Public Sub UpdatePropertyDataSize(ByVal value As Integer) Implements IFObjectPropertyTagAdapter.UpdatePropertyDataSize
        _propertyDataSize = value
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Name} as {_type}"
    End Function

    ''' <summary>
    ''' The end check compares the last byte of the property data against an inclusive
    ''' objectEndOffset. With the reader at 100 after the tag and a size of 4, the data ends at byte
    ''' 103, so objectEndOffset must be at least 103. PropertyFactory.ValidateDataSize must also
    ''' accept the size. On failure with throwErrors false, all state is cleared and the reader
    ''' returns to tagStartOffset.
    ''' </summary>
    Public Function TryRead(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal objectEndOffset As Long, ByVal throwErrors As Boolean) As Boolean Implements IFObjectPropertyTagAdapter.TryRead
        Dim tagStartOffset As Long = reader.Position
        Dim success As Boolean = TryReadData(reader, profile, objectEndOffset, throwErrors)
        Dim afterTagDataOffset As Long = reader.Position + _propertyDataSize - 1

        If success AndAlso PropertyFactory.ValidateDataSize(Me, False) AndAlso afterTagDataOffset <= objectEndOffset Then
            EndRead(tagStartOffset, reader.Position, profile)
        Else
            If throwErrors Then Throw New InvalidOperationException(String.Format("Failed to read property data tag {0} ", Me))
            _typeName = Nothing
            _descriptor = Nothing
            _arrayItemObjectDescriptor = Nothing
            Clear()
            success = False
            reader.Seek(tagStartOffset, SeekOrigin.Begin)
        End If

        Return success
    End Function

    ''' <summary>
    ''' Reads with no end bound and errors thrown, so failures surface as exceptions and the Boolean
    ''' result is not needed.
    ''' </summary>
    Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
        TryReadData(reader, profile, Nothing, True)
    End Sub

    ''' <summary>
    ''' endOffset is inclusive: at position 96 with end 103, 8 bytes fit since 96 + 8 = 104 = 103 +
    ''' 1. Without an end offset, every read is allowed.
    ''' </summary>
    Protected Function CanRead(ByVal reader As IUBinaryReader, ByVal dataSize As Integer, ByVal endOffset? As Long) As Boolean
        If Not endOffset.HasValue Then Return True
        Return reader.Position + dataSize <= endOffset + 1
    End Function

    ''' <summary>
    ''' Sets the type name from the enum. For StructProperty it then replaces it with the struct
    ''' name or, when that has not been read yet, with the descriptor's Type if that is non-empty.
    ''' </summary>
    Protected Overridable Sub Init(ByVal propertyName As String, ByVal type As PropertyType, ByVal structName As String)
        _typeName = type.ToString()

        If Not _objectDescriptor Is Nothing Then
            _descriptor = _objectDescriptor.GetProperty(propertyName)
            _arrayItemObjectDescriptor = _descriptor?.ArrayItemObjectDescriptor
        End If

        If type = PropertyType.StructProperty Then
            ' When Struct reference is not yet read try set struct name from ObjectDescriptor
            If String.IsNullOrEmpty(structName) Then
                If Not String.IsNullOrEmpty(_descriptor?.Type) Then
                    _typeName = _descriptor?.Type
                End If
            Else
                _typeName = structName
            End If
        End If
    End Sub

End Class
End Namespace
