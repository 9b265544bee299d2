' Keeps a string copy of the package's name table next to the package's own entries, and answers
' lookups by index or by text. It is its own default INameProvider. SetNameProvider lets another
' provider answer index lookups for NameAdapter instances until ResetNameProvider restores this
' one. Adds and removes go to the package first and are then mirrored in the string copy, so the
' two stay in step.
Imports UPK.Utils.Packages

Namespace Adapters
  Public Class NameArrayAdapter
    Implements INameArrayAdapter, INameProvider

    Private ReadOnly _value As UPKPackage
    Private _names As IEnumerable(Of String)
    Private _nameProvider As INameProvider

    Public Sub New(value As UPKPackage)
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

      _value = value
      ' Snapshot taken as an array; later edits must go through AddNameEntry and RemoveNameEntry
      ' to keep it matching _value.Names.
      _names = _value.Names.Select(Function(x) x.ToString()).ToArray()
      _nameProvider = Me
    End Sub

    Public ReadOnly Property Names As IEnumerable(Of String) Implements INameArrayAdapter.Names
      Get
        Return _names
      End Get
    End Property

    Public ReadOnly Property NameEntries As IEnumerable(Of FNameEntry) Implements INameArrayAdapter.NameEntries
      Get
        Return _value.Names
      End Get
    End Property

    Public ReadOnly Property NameProvider As INameProvider Implements INameArrayAdapter.NameProvider
      Get
        Return _nameProvider
      End Get
    End Property

    Public Sub AddNameEntry(entry As FNameEntry) Implements INameArrayAdapter.AddNameEntry
      _value.AddNameEntry(entry)
      _names = _names.Append(entry.ToString()).ToArray()
    End Sub

    Public Sub RemoveNameEntry(nameIndex As Integer) Implements INameArrayAdapter.RemoveNameEntry
      _value.RemoveNameEntry(nameIndex)
      ' The guard stops RemoveAt throwing when the index lies past the cached list. Later entries
      ' shift down by one, so any stored index above nameIndex now names the following entry.
      If nameIndex <= _names.Count() - 1 Then
        Dim items As List(Of String) = _names.ToList()
        items.RemoveAt(nameIndex)
        _names = items.ToArray()
      End If
    End Sub

    ''' <summary>
    ''' Checks bounds against the cached strings, not against the package's entries.
    ''' </summary>
    Public Function HasIndex(nameIndex As Integer) As Boolean Implements INameProvider.HasIndex
      Return Not (nameIndex < 0 OrElse nameIndex >= _names.Count())
    End Function

    Public Function GetName(nameIndex As Integer) As String Implements INameProvider.GetName
      Return _names(nameIndex)
    End Function

    Public Function HasName(name As String) As Boolean Implements INameArrayAdapter.HasName
      Return _names.Contains(name)
    End Function

    ''' <summary>
    ''' Returns -1 when the name is absent, as List.IndexOf does.
    ''' </summary>
    Public Function GetIndex(name As String) As Integer Implements INameArrayAdapter.GetIndex
      Return _names.ToList().IndexOf(name)
    End Function

    ''' <summary>
    ''' Matches on FNameEntry.Value and sets only NameIndex on the result. When no entry matches it
    ''' throws rather than returning Nothing.
    ''' </summary>
    Public Function GetUNameIndex(name As String) As Core.UNameIndex Implements INameArrayAdapter.GetUNameIndex
      Dim result As Core.UNameIndex = Nothing
      Dim entry As FNameEntry = _value.Names.FirstOrDefault(Function(x) x.Value = name)
      If entry Is Nothing Then Throw New InvalidOperationException($"Name entry '{name}' not found in package names")

      Dim nameIndex As Integer = _value.Names.ToList().IndexOf(entry)
      result = New Core.UNameIndex()
      result.NameIndex = nameIndex
      Return result
    End Function

    Public Function GetNameEntryExport(nameIndex As Integer) As BinaryExports.NameEntryExport Implements INameArrayAdapter.GetNameEntryExport
      Dim result As BinaryExports.NameEntryExport = Nothing
      ' An out-of-range index, including a negative one, returns Nothing instead of throwing.
      If nameIndex >= 0 AndAlso nameIndex <= _value.Names.Count() - 1 Then
        Dim value As FNameEntry = _value.Names(nameIndex)
        result = New BinaryExports.NameEntryExport(nameIndex, Core.FString.CreateASCIISTring(value.Name.Value))
      End If
      Return result
    End Function

    Public Sub SetNameProvider(nameProvider As INameProvider) Implements INameArrayAdapter.SetNameProvider
      _nameProvider = nameProvider
    End Sub

    Public Sub ResetNameProvider() Implements INameArrayAdapter.ResetNameProvider
      _nameProvider = Me
    End Sub
  End Class
End Namespace
