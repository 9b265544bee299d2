' Immutable record of one object's change, carrying its adapter, flags for a name change, a data
' change and deletion, and its sizes before and after. PackageUpdater uses TotalSizeIncrement and
' PropertySizeIncrement to decide between inserting bytes in place, padding with zeros, or moving
' the object.
Imports UPK.Utils.Adapters.Objects

Namespace Adapters.Updaters.Results

  Public Class ObjectUpdateResult

    Private ReadOnly _adapter As IObjectAdapter
    ''' <summary>
    ''' The part of the growth that falls in the property section; any remainder of
    ''' TotalSizeIncrement is handled as extra data near the object's end.
    ''' </summary>
    Private ReadOnly _propertySizeIncrement As Integer
    Private ReadOnly _originalSize As Integer
    Private ReadOnly _updatedSize As Integer

    Private ReadOnly _isNameUpdated As Boolean
    Private ReadOnly _isObjectUpdated As Boolean
    Private ReadOnly _isObjectDeleted As Boolean

    Public Sub New(adapter As IObjectAdapter, isNameUpdated As Boolean, isObjectUpdated As Boolean, isObjectDeleted As Boolean, propertySizeIncrement As Integer, originalSize As Integer, updatedSize As Integer)
      _adapter = adapter
      _propertySizeIncrement = propertySizeIncrement
      _originalSize = originalSize
      _updatedSize = updatedSize
      _isNameUpdated = isNameUpdated
      _isObjectUpdated = isObjectUpdated
      _isObjectDeleted = isObjectDeleted
    End Sub

    Public ReadOnly Property Adapter As IObjectAdapter
      Get
        Return _adapter
      End Get
    End Property

    Public ReadOnly Property IsNameUpdated As Boolean
      Get
        Return _isNameUpdated
      End Get
    End Property

    Public ReadOnly Property IsObjectUpdated As Boolean
      Get
        Return _isObjectUpdated
      End Get
    End Property

    Public ReadOnly Property IsObjectDeleted As Boolean
      Get
        Return _isObjectDeleted
      End Get
    End Property

    Public ReadOnly Property OriginalSize As Integer
      Get
        Return _originalSize
      End Get
    End Property

    Public ReadOnly Property UpdatedSize As Integer
      Get
        Return _updatedSize
      End Get
    End Property

    Public ReadOnly Property PropertySizeIncrement As Integer
      Get
        Return _propertySizeIncrement
      End Get
    End Property

    ''' <summary>
    ''' Derived, not stored: 120 bytes originally and 150 updated gives 30, while shrinking to 100
    ''' gives -20. New objects built with an original size of 0 report their full size.
    ''' </summary>
    Public ReadOnly Property TotalSizeIncrement As Integer
      Get
        Return _updatedSize - _originalSize
      End Get
    End Property

  End Class

End Namespace
