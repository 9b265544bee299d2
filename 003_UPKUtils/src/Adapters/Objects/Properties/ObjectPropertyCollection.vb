' Holds an ordered list of tagged properties followed by an optional closing tag. TryRead builds
' the list by reading tags until a non-property tag ends it. Size, name, reference and offset
' queries aggregate over the list, and the closing tag is included where it matters for
' serialization. WriteData writes properties in list order and then the closing tag, matching the
' read order.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.ObjectDescriptors

Namespace Adapters.Objects.Properties
    Public Class ObjectPropertyCollection
        Inherits FileDataBase

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _adapterFactory As IAdapterFactory
        Private ReadOnly _objectDescriptor As IObjectDescriptor
        Private ReadOnly _className As String
        ''' <summary>
        ''' Holds the non-property tag that ended the read. It stays Nothing when no terminator was
        ''' read, and every method that sizes or writes the collection then skips it.
        ''' </summary>
        Private _closingTag As Tags.IFObjectPropertyTagAdapter
        ''' <summary>
        ''' List order is the serialization order. Duplicate names are allowed, and lookups by name
        ''' return the first match.
        ''' </summary>
        Private _properties As List(Of FObjectPropertyAdapterBase) = New List(Of FObjectPropertyAdapterBase)()

        Public Sub New(package As IPackageAdapter, adapterFactory As IAdapterFactory, className As String, objectDescriptor As IObjectDescriptor)
            _package = package
            _adapterFactory = adapterFactory
            _className = className
            _objectDescriptor = objectDescriptor
        End Sub

        Public ReadOnly Property Values As IEnumerable(Of FObjectPropertyAdapterBase)
            Get
                Return _properties
            End Get
        End Property

        Public ReadOnly Property ClosingTag As Tags.IFObjectPropertyTagAdapter
            Get
                Return _closingTag
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the list from a snapshot of the current properties. A property that fails to
        ''' port is dropped and described in the returned report, so the list can come out shorter
        ''' than it went in.
        ''' </summary>
        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Dim report As List(Of String) = New List(Of String)()
            Dim oldValues As FObjectPropertyAdapterBase()
            oldValues = _properties.ToArray()
            _properties.Clear()

            For Each oldProperty As FObjectPropertyAdapterBase In oldValues
                Try
                    Dim newTag As Tags.IFObjectPropertyTagAdapter = Tags.PropertyTagFactory.Port(oldProperty.Tag, originalProfile, targetProfile)
                    Dim newProperty As FObjectPropertyAdapterBase = Tags.PropertyFactory.Port(oldProperty, newTag, originalProfile, targetProfile, report)
                    _properties.Add(newProperty)
                Catch ex As Exception
                    report.Add($"Property {oldProperty.TagName} of type {oldProperty.TagType} could not be converted: {ex.Message}")
                End Try
            Next

            ' The closing tag is ported separately because it is kept outside the list.
            If Not _closingTag Is Nothing Then
                _closingTag = Tags.PropertyTagFactory.Port(_closingTag, originalProfile, targetProfile)
            End If

            Return report
        End Function

        ''' <summary>
        ''' Sums each property's tag-plus-payload size and adds the closing tag. For example,
        ''' properties of 28 and 32 bytes with an 8-byte closing tag total 68.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim size As Long = 0
            size += _properties.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))

            If Not _closingTag Is Nothing Then
                size += _closingTag.GetCalculatedLocalDataSize(profile)
            End If

            Return size
        End Function

        Public Sub AddProperty(value As FObjectPropertyAdapterBase)
            _properties.Add(value)
        End Sub

        Public Sub AddProperties(values As IEnumerable(Of FObjectPropertyAdapterBase))
            _properties.AddRange(values)
        End Sub

        ''' <summary>
        ''' Returns a materialized array of every property whose name appears in names, including
        ''' each of several entries that share a name.
        ''' </summary>
        Public Function GetProperties(names As IEnumerable(Of String)) As IEnumerable(Of FObjectPropertyAdapterBase)
            Return _properties.Where(Function(x) names.Contains(x.Name)).ToArray()
        End Function

        ''' <summary>
        ''' Returns the first property with this name, or Nothing when none matches.
        ''' </summary>
        Public Function GetProperty(name As String) As FObjectPropertyAdapterBase
            Return _properties.FirstOrDefault(Function(x) x.Name = name)
        End Function

        ''' <summary>
        ''' Skips properties that are not of type T, so a same-named property of another adapter
        ''' type gives Nothing.
        ''' </summary>
        Public Function GetProperty(Of T As FObjectPropertyAdapterBase)(name As String) As T
            Return _properties.OfType(Of T).FirstOrDefault(Function(x) x.Name = name)
        End Function

        Public Function HasProperty(name As String) As Boolean
            Return _properties.Any(Function(x) x.Name = name)
        End Function

        Public Sub RemoveProperties(names As IEnumerable(Of String))
            For Each name As String In names
                RemoveProperty(name)
            Next
        End Sub

        ''' <summary>
        ''' Removes only the first property with this name. A duplicate-named entry stays until the
        ''' name is removed again.
        ''' </summary>
        Public Sub RemoveProperty(name As String)
            Dim toRemove As FObjectPropertyAdapterBase = GetProperty(name)
            If Not toRemove Is Nothing Then _properties.Remove(toRemove)
        End Sub

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return _properties.SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray()
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim indices As List(Of UNameIndex) = New List(Of UNameIndex)()
            indices.AddRange(MyBase.GetNameIndices(profile))
            indices.AddRange(_properties.SelectMany(Function(x) x.GetNameIndices(profile)).ToArray())
            If Not _closingTag Is Nothing Then indices.AddRange(_closingTag.GetNameIndices(profile))
            Return indices
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return _properties.SelectMany(Function(x) x.GetObjectReferences(profile)).ToArray()
        End Function

        ''' <summary>
        ''' Reads properties until a closing tag is found, a tag fails to read, or endOffset limits
        ''' the tag reads. On a non-throwing failure it leaves the collection empty and rewinds the
        ''' reader.
        ''' </summary>
        Public Function TryRead(reader As IUBinaryReader, profile As IPackageProfile, endOffset As Long, throwErrors As Boolean) As Boolean
            Dim startOffset As Long = reader.Position
            Dim [property] As Tags.IFObjectPropertyTagAdapter
            _properties.Clear()

            While (True)
                ' A new tag object is created for each entry, and it carries the class name and
                ' descriptor the tag factory is given.
                [property] = Tags.PropertyTagFactory.Create(_package, profile, _adapterFactory, _className, _objectDescriptor)
                If [property].TryRead(reader, profile, endOffset, throwErrors) Then
                    If [property].IsProperty Then
                        ' The tag has been read at this point, so the property factory reads the
                        ' payload that follows it from the current position.
                        Dim value As FObjectPropertyAdapterBase = Tags.PropertyFactory.CreateProperty(reader, [property], _package, profile)
                        _properties.Add(value)
                    Else
                        ' A tag that is not a property ends the list, and it is kept so it can be
                        ' sized and written back.
                        _closingTag = [property]
                        Exit While
                    End If
                Else
                    ' A failed tag read discards everything parsed so far, so a partial list is
                    ' never kept.
                    _properties.Clear()
                    Exit While
                End If
            End While

            ' Success needs at least one property unless throwErrors is set. With throwErrors
            ' False, a closing tag with no properties before it still counts as failure.
            If _properties.Any() OrElse throwErrors Then
                EndRead(startOffset, reader.Position, profile)
                Return True
            Else
                ' On failure the closing tag is cleared and the stream restored, leaving no trace
                ' of the attempt.
                _closingTag = Nothing
                reader.Seek(startOffset, SeekOrigin.Begin)
                Return False
            End If
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' The write order of properties and then the closing tag matches the order TryRead
        ''' consumes them.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            For Each entry As FObjectPropertyAdapterBase In _properties
                entry.Write(writer, profile)
            Next

            If Not _closingTag Is Nothing Then _closingTag.Write(writer, profile)
        End Sub
    End Class
End Namespace
