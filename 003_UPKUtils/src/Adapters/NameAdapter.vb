' Turns a name index plus a numeric suffix into display text and caches it until the index or
' suffix changes. The text comes from the name array's current NameProvider, so swapping providers
' changes later lookups.
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
  Public Class NameAdapter
    Implements INameAdapter

    Private ReadOnly _names As INameArrayAdapter
    ''' <summary>
    ''' UNameIndex is a reference type, so Update writes into the same object the caller passed in.
    ''' </summary>
    Private _value As UNameIndex
    Private _isResolved As Boolean

    Private _name As String
    ''' <summary>
    ''' Last resolved index; Resolve compares it with _value.NameIndex to catch changes made to the
    ''' record directly.
    ''' </summary>
    Private _nameIndex As Integer

    Public Sub New(names As INameArrayAdapter, value As UNameIndex)
      If names Is Nothing Then Throw New ArgumentNullException(NameOf(names))
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

      _names = names
      _value = value
      _nameIndex = _value.NameIndex
    End Sub

    Public ReadOnly Property NameIndex As UNameIndex Implements INameAdapter.NameIndex
      Get
        Return _value
      End Get
    End Property

    Public ReadOnly Property IsNone As Boolean Implements INameAdapter.IsNone
      Get
        Return ToString() = UConstants.None
      End Get
    End Property

    Public Sub Update(nameIndex As UNameIndex) Implements INameAdapter.Update
      _value.NameIndex = nameIndex.NameIndex
      _value.Suffix = nameIndex.Suffix
      _isResolved = False
    End Sub

    Public Overrides Function ToString() As String
      Resolve()
      Return _name
    End Function

    ''' <summary>
    ''' Suffix 0 means no suffix, and a positive suffix n appends n-1, so "Mesh" with suffix 3 gives
    ''' "Mesh_2". Index -1 gives None. A negative suffix, or any other index the provider lacks,
    ''' throws.
    ''' </summary>
    Private Sub Resolve()
      Dim newNameIndex As Integer = _value.NameIndex
      If _nameIndex <> newNameIndex Then
        Dim previousNameIndex As Integer = _nameIndex
        _nameIndex = newNameIndex
        _isResolved = False
      End If
      If _isResolved Then Return

      If _names.NameProvider.HasIndex(newNameIndex) Then
        _name = _names.NameProvider.GetName(newNameIndex).ToString()
        If _value.Suffix > 0 Then
          _name = $"{_name}_{_value.Suffix - 1}"
        ElseIf _value.Suffix < 0 Then
          Throw New InvalidOperationException($"Invalid name suffix {_value.Suffix}")
        End If
      ElseIf newNameIndex = -1 Then
        _name = UConstants.None
      Else
        Throw New InvalidOperationException($"Invalid name index {newNameIndex}")
      End If
      _isResolved = True
    End Sub

    ''' <summary>
    ''' Tests the conditions Resolve would throw on, without resolving or caching anything.
    ''' </summary>
    Public Function GetIsValid() As Boolean Implements INameAdapter.GetIsValid
      Return _value.Suffix >= 0 AndAlso (_value.NameIndex = -1 OrElse _names.NameProvider.HasIndex(_value.NameIndex))
    End Function
  End Class
End Namespace
