' Wraps one import record and exposes its package, type and object names and its owner reference
' as adapters. The adapters are built through the shared factory on first read. Update writes the
' new values into the record, then pushes the same values into each adapter so their cached name
' text is refreshed.
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
  Public Class ObjectImportAdapter
    Implements IObjectImportAdapter

    Private ReadOnly _package As IPackageAdapter
    Private ReadOnly _adapterFactory As IAdapterFactory
    Private ReadOnly _value As FObjectImport

    ''' <summary>
    ''' Each is created on first read and reused, so Update can refresh them in place.
    ''' </summary>
    Private _packageName As INameAdapter
    Private _typeName As INameAdapter
    Private _name As INameAdapter
    Private _owner As IObjectReferenceAdapter

    Public Sub New(package As IPackageAdapter, adapterFactory As IAdapterFactory, value As FObjectImport)
      If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
      If adapterFactory Is Nothing Then Throw New ArgumentNullException(NameOf(adapterFactory))

      _package = package
      _adapterFactory = adapterFactory
      _value = value
    End Sub

    Public ReadOnly Property PackageName As INameAdapter Implements IObjectImportAdapter.PackageName
      Get
        If _packageName Is Nothing Then _packageName = _adapterFactory.CreateNameAdapter(_value.PackageName)
        Return _packageName
      End Get
    End Property

    Public ReadOnly Property TypeName As INameAdapter Implements IObjectImportAdapter.TypeName
      Get
        If _typeName Is Nothing Then _typeName = _adapterFactory.CreateNameAdapter(_value.TypeName)
        Return _typeName
      End Get
    End Property

    Public ReadOnly Property Name As INameAdapter Implements IObjectImportAdapter.Name
      Get
        If _name Is Nothing Then _name = _adapterFactory.CreateNameAdapter(_value.Name)
        Return _name
      End Get
    End Property

    Public ReadOnly Property Owner As IObjectReferenceAdapter Implements IObjectImportAdapter.Owner
      Get
        If _owner Is Nothing Then _owner = _adapterFactory.CreateObjectReferenceAdapter(_value.Owner)
        Return _owner
      End Get
    End Property

    ''' <summary>
    ''' The name followed by the type in parentheses, such as "N (T)".
    ''' </summary>
    Public ReadOnly Property Description As String Implements IObjectImportAdapter.Description
      Get
        Return $"{Name} ({TypeName})"
      End Get
    End Property

    Public ReadOnly Property Value As FObjectImport Implements IObjectImportAdapter.Value
      Get
        Return _value
      End Get
    End Property

    ''' <summary>
    ''' The record is updated first, then each adapter. Reading the properties here also builds any
    ''' adapter not yet created.
    ''' </summary>
    Public Sub Update(package As UNameIndex, type As UNameIndex, name As UNameIndex, owner As UObjectReference) Implements IObjectImportAdapter.Update
      _value.Update(package, type, name, owner)
      PackageName.Update(package)
      TypeName.Update(type)
      Me.Name.Update(name)
      Me.Owner.Update(owner)
    End Sub

    Public Overrides Function ToString() As String
      Dim result As String
      ' When the owner's name equals the import's own name, the owner is left out, giving
      ' "Package: P, Name: N, Type: T".
      If Owner.ReferenceName = Name.ToString() Then
        result = $"Package: {PackageName}, Name: {Name}, Type: {TypeName}"
      Else
        result = $"Package: {PackageName}, Name: {Name}, Type: {TypeName}, Owner: {Owner}"
      End If
      Return result
    End Function
  End Class
End Namespace
