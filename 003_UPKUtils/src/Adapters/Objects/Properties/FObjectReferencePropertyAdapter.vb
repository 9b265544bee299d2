' Holds a property whose payload is an object reference. The reference is read as a
' UObjectReference, wrapped by the tag's adapter factory, and reported through GetObjectReferences
' so that reference remapping can see it. Porting and writing operate on the wrapped
' UObjectReference.
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectReferencePropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of IObjectReferenceAdapter)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return Value.Value.Port(originalProfile, targetProfile)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim objectReference As UObjectReference = New UObjectReference()
            objectReference.Read(reader, profile)
            ' The factory wraps the raw reference so callers work with an adapter instead of the
            ' bare index.
            _value = _tag.AdapterFactory.CreateObjectReferenceAdapter(objectReference)
        End Sub

        ''' <summary>
        ''' Builds a new reference from the integer and stores it inside the existing adapter.
        ''' ReadData must therefore have created _value before this is called.
        ''' </summary>
        Public Sub UpdateIntValue(value As Integer)
            _value.Update(UObjectReference.Create(value))
        End Sub

        ''' <summary>
        ''' Exactly one reference is returned, the one currently held by the adapter.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return New UObjectReference() {_value.Value}
        End Function

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return _value.ToString()
            End Get
        End Property

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Value.Write(writer, profile)
        End Sub
    End Class
End Namespace
