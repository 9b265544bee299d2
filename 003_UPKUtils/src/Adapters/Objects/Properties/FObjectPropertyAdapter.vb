' Defines the common shape of a tagged property. The non-generic base owns the package and tag,
' writes the tag followed by the payload, and derives sizes from the tag. The generic base adds a
' typed value. Two concrete fallbacks are included: one carries a FileDataBase payload, and one
' keeps unparsed raw bytes. Subclasses supply only ReadData and WritePropertyData, while the tag
' is read and written around them.
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    ''' <summary>
    ''' Generic payload adapter for any FileDataBase type that has a parameterless constructor.
    ''' Reading, writing and porting are all delegated to that payload object.
    ''' </summary>
    Public Class FObjectPropertyAdapter(Of TValue As {New, FileDataBase})
        Inherits FObjectPropertyAdapterBase(Of TValue)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
            ' The payload is created up front so ReadData can fill the existing instance in place.
            _value = New TValue()
        End Sub

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return Value.Port(originalProfile, targetProfile)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value.Read(reader, profile)
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub
    End Class

    ''' <summary>
    ''' Fallback for property types without a dedicated adapter. The payload is kept as opaque bytes
    ''' and written back unchanged, so the data survives a round trip without being interpreted.
    ''' </summary>
    Public Class FObjectPropertyAdapter
        Inherits FObjectPropertyAdapterBase

        Private _value As Byte()

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' The byte count comes entirely from the tag's PropertyDataSize, so the tag must have
            ' been read before this runs.
            _value = reader.ReadBytes(_tag.PropertyDataSize)
        End Sub

        Public Overrides ReadOnly Property IsSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ValueAsBytes As Byte()
            Get
                Return _value
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return $"{Me.GetType().Name} {_tag} (not implemented)"
        End Function

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteBytes(_value)
        End Sub
    End Class

    ''' <summary>
    ''' Adds a strongly typed value to the tagged property. The value is exposed read-only through
    ''' Value and replaced through Update.
    ''' </summary>
    Public MustInherit Class FObjectPropertyAdapterBase(Of TValue)
        Inherits FObjectPropertyAdapterBase

        Protected _value As TValue

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public ReadOnly Property Value As TValue
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' Replaces the value without adjusting the tag's PropertyDataSize. Subclasses whose
        ''' payload length can vary must resize the tag themselves.
        ''' </summary>
        Public Sub Update(value As TValue)
            _value = value
        End Sub

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return _value.ToString()
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{Me.GetType().Name} {_tag.Name}: {_value} ({_tag.TypeName})"
        End Function

    End Class

    ''' <summary>
    ''' Root of every property adapter. It pairs an immutable package reference with a replaceable
    ''' tag, and the tag supplies the name, the type and the payload length used in every size
    ''' calculation.
    ''' </summary>
    Public MustInherit Class FObjectPropertyAdapterBase
        Inherits FileDataBase

        Protected ReadOnly _package As IPackageAdapter
        Protected _tag As Tags.IFObjectPropertyTagAdapter

        ''' <summary>
        ''' Both arguments are required, because nearly every member dereferences _tag and
        ''' ValidateCalculatedDataSize reads the package profile.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If tag Is Nothing Then Throw New ArgumentNullException(NameOf(tag))
            _package = package
            _tag = tag
        End Sub

        Public ReadOnly Property Tag As Tags.IFObjectPropertyTagAdapter
            Get
                Return _tag
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _tag.Name
            End Get
        End Property

        Public Overridable ReadOnly Property TagName As String
            Get
                Return _tag.Name
            End Get
        End Property

        Public Overridable ReadOnly Property ValueString As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property IsSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property TagType As String
            Get
                Return _tag.TypeName
            End Get
        End Property

        Public ReadOnly Property IsUnknownName As Boolean
            Get
                Return _tag.IsUnknownName
            End Get
        End Property

        Public ReadOnly Property Package As IPackageAdapter
            Get
                Return _package
            End Get
        End Property

        ''' <summary>
        ''' Swaps in a different tag, as done after porting. Every later size and name result then
        ''' comes from the new tag.
        ''' </summary>
        Public Sub UpdateTag(tag As Tags.IFObjectPropertyTagAdapter)
            _tag = tag
        End Sub

        ''' <summary>
        ''' Total on-disk size is the payload length recorded in the tag plus the tag's own
        ''' serialized size. For example, a tag of 24 bytes with PropertyDataSize 4 gives 28.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _tag.PropertyDataSize + _tag.GetCalculatedLocalDataSize(profile)
        End Function

        ''' <summary>
        ''' Compares the bytes actually consumed while reading, payload plus tag, against the
        ''' computed size under the package's profile. It throws with the difference when they
        ''' disagree, for example expected 28 B against calculated 32 B gives Diff = -4B.
        ''' </summary>
        Public Sub ValidateCalculatedDataSize()
            Dim expectedSize As Long = MeasuredByteRange.Size + _tag.MeasuredByteRange.Size
            Dim calculatedSize As Long = GetCalculatedLocalDataSize(_package.Profile)
            If expectedSize <> calculatedSize Then
                Throw New InvalidOperationException($"Property {_tag.Name} Type {_tag.Type}: Invalid calculated data size {calculatedSize}B. Expected {expectedSize}B. Diff = {expectedSize - calculatedSize}B")
            End If
        End Sub

        Protected MustOverride Sub WritePropertyData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)

        ''' <summary>
        ''' The tag is always written before the payload, which mirrors the read order that
        ''' subclasses rely on.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            _tag.Write(writer, profile)
            WritePropertyData(writer, profile)
        End Sub

        ''' <summary>
        ''' Covers only the tag's names. Subclasses whose payload holds names add them on top of
        ''' this result.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return _tag.GetNameIndices(profile)
        End Function

        ''' <summary>
        ''' Subtracting the tag's size leaves just the payload length, which equals the tag's
        ''' PropertyDataSize. In the 28-byte example this gives 4.
        ''' </summary>
        Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Long
            Return GetCalculatedLocalDataSize(profile) - _tag.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
