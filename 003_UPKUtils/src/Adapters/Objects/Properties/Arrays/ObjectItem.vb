' Reads one array element made of a nested property collection, bounded by the end offset of the
' enclosing array. Reading goes through TryReadData, which rolls the reader back to where it
' started if the properties fail to parse or run past the bound. Size, porting, offset records,
' name indices and object references all delegate to the collection it built.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Arrays
    Public Class ObjectItem
        Inherits FileDataBase

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _adapterFactory As IAdapterFactory
        Private _className As String
        ''' <summary>
        ''' Passed, together with the class name, to each property collection built during a read.
        ''' </summary>
        Private _objectDescriptor As IObjectDescriptor
        ''' <summary>
        ''' Stays Nothing until TryReadData runs, and every delegating member depends on it being
        ''' set.
        ''' </summary>
        Private _properties As ObjectPropertyCollection

        Public Sub New(package As IPackageAdapter, adapterFactory As IAdapterFactory, className As String, objectDescriptor As IObjectDescriptor)
            _package = package
            _adapterFactory = adapterFactory
            _className = className
            _objectDescriptor = objectDescriptor
        End Sub

        Public ReadOnly Property Properties As ObjectPropertyCollection
            Get
                Return _properties
            End Get
        End Property

        Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return _properties.Port(originalProfile, targetProfile)
        End Function

        ''' <summary>
        ''' On failure the reader is restored to the element's start and EndRead is not called, so
        ''' the caller sees no consumed bytes.
        ''' </summary>
        Public Function TryReadData(reader As IUBinaryReader, profile As IPackageProfile, endOffset As Int64) As Boolean
            Dim startOffset = reader.Position

            ' A new collection is built on each attempt, so an earlier failed read leaves no
            ' partial properties behind.
            _properties = New ObjectPropertyCollection(_package, _adapterFactory, _className, _objectDescriptor)

            If Not _properties.TryRead(reader, profile, endOffset, False) Then
                reader.Seek(startOffset, SeekOrigin.Begin)
                Return False
            End If

            ' Tolerates finishing at most one byte past endOffset. For example, with endOffset
            ' 100, position 101 passes and position 102 rejects the item.
            If reader.Position > endOffset + 1I Then
                reader.Seek(startOffset, SeekOrigin.Begin)
                Return False

            End If

            ' Reached only when both checks pass, and given the element's start and end positions.
            EndRead(startOffset, reader.Position, profile)
            Return True
        End Function

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            _properties.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _properties.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return _properties.GetLocalOffsetRecords(profile)
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return _properties.GetNameIndices(profile)
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return _properties.GetObjectReferences(profile)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Throw New NotImplementedException
        End Sub
    End Class
End Namespace
