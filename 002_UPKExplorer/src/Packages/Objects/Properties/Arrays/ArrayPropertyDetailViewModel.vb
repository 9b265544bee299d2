' Dialog model that shows one array property's items in detail. It is built from an
' ArrayPropertyViewModel, keeps that array with its property info, and starts with the first item
' selected. It also decides once, at construction, whether a flat list may be offered.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties.Arrays
Public Class ArrayPropertyDetailViewModel
    Inherits DialogViewModelBase

    Private _selectedItem As NamedEditableValueViewModel
    Private ReadOnly _Content As ArrayPropertyViewModel
    Private ReadOnly _CanShowFlatList As Boolean
    Private ReadOnly _PropInfo As IPropertyInfo

    Sub New(vm As ArrayPropertyViewModel)

        MyBase.New(True)

        _Content = vm
        ' FirstOrDefault gives Nothing when the array has no items, so SelectedItem then starts
        ' empty.
        _selectedItem = vm.Items.FirstOrDefault()

        _CanShowFlatList = True

        ' Non-structure arrays always allow the flat list; structure arrays allow it only while
        ' the uncapped row count is at most 100, so 120 expanded rows disables it.
        If (vm.IsStructure) Then
            _CanShowFlatList = (vm.ExpandedRowCount <= PropertiesConstants.MaxFlatListStructureArrayCount)
        End If

        _PropInfo = vm.PropInfo

    End Sub

    Public ReadOnly Property Content As ArrayPropertyViewModel
        Get
            Return _Content
        End Get
    End Property

    Public ReadOnly Property CanShowFlatList As Boolean
        Get
            Return _CanShowFlatList
        End Get
    End Property

    Public ReadOnly Property PropInfo As IPropertyInfo
        Get
            Return _PropInfo
        End Get
    End Property

    Public Property SelectedItem As NamedEditableValueViewModel
        Get
            Return _selectedItem
        End Get
        Set(value As NamedEditableValueViewModel)

            ' This is a reference comparison, so assigning the same instance again raises no
            ' change notification.
            If (value Is _selectedItem) Then
                Return
            End If

            _selectedItem = value

            OnPropertyChanged(NameOf(SelectedItem))

        End Set
    End Property

End Class
End Namespace
