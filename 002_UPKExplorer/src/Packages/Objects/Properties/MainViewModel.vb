' Top-level model for an object's property list. The constructor and every Reload dispose the
' current property view models, then build new ones from the adapter's ObjectProperties through
' PropertyFactory and subscribe to each. A child's IsDirty change recomputes IsDirty as any-dirty,
' and a SizeDiff change re-raises the summed SizeDiff. Save forwards to each property in list
' order. The model also reports the adapter's sizes for unknown data before the properties and for
' serialized data.
Imports System.ComponentModel
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
Public Class MainViewModel

    Inherits DialogDisplayerViewModelBase

    Private ReadOnly _dialogService As IPackageDialogService
    Private ReadOnly _objectAdapter As IObjectAdapter
    Private _hasError As Boolean
    ''' <summary>
    ''' Starting with an empty array lets the first Reload dispose without special-casing.
    ''' </summary>
    Private _properties As IEnumerable(Of PropertyViewModelBase) = {}
    Private _isDirty As Boolean

    Sub New(value As IObjectAdapter, dialogService As IPackageDialogService)

        MyBase.New(True)

        ' Both arguments are required; a missing one fails here instead of at a later use.
        If value Is Nothing Then
            Throw New ArgumentNullException(NameOf(value))
        End If

        If dialogService Is Nothing Then
            Throw New ArgumentNullException(NameOf(dialogService))
        End If

        _objectAdapter = value
        _dialogService = dialogService

        ' Properties are therefore populated as soon as the constructor returns.
        Reload()

    End Sub

    Public ReadOnly Property DataSizeBeforeProperties As Long
        Get
            ' Guarded against a missing adapter, with 0 then meaning no unknown data.
            If (_objectAdapter Is Nothing) Then
                Return 0
            End If

            Return _objectAdapter.UnknownDataSizeBeforeProperties
        End Get
    End Property

    Public ReadOnly Property HasUnknownDataBeforeProperties As Boolean
        Get
            Return (DataSizeBeforeProperties > 0)
        End Get
    End Property

    Public ReadOnly Property Properties As IEnumerable(Of PropertyViewModelBase)
        Get
            Return _properties
        End Get
    End Property

    Public ReadOnly Property HasSerializedData As Boolean
        Get
            Return (SerializedDataSize > 0)
        End Get
    End Property

    Public ReadOnly Property SerializedDataSize As Long
        Get
            Return _objectAdapter.SerializedDataRange.Size
        End Get
    End Property

    Public ReadOnly Property SizeDiff As Integer
        Get
            ' Computed on every read; the change notification comes from OnPropPropertyChanged.
            Return _properties.Sum(Function(x) x.SizeDiff)
        End Get
    End Property

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)

            If value = _isDirty Then
                Return
            End If

            _isDirty = value
            OnPropertyChanged(NameOf(IsDirty))

        End Set
    End Property

    Public Property [HasError] As Boolean
        Get
            Return _hasError
        End Get
        Set(value As Boolean)

            If value = _hasError Then
                Return
            End If

            _hasError = value
            OnPropertyChanged(NameOf([HasError]))

        End Set
    End Property

    Public Sub Reload()

        ' Old view models are detached and disposed first, so they stop raising events into this
        ' model.
        DisposeProperties()
        ' ToArray runs the lazy Select once, so each property gets exactly one view model and one
        ' handler instead of new ones on every enumeration.
        _properties = _objectAdapter.ObjectProperties.Select(AddressOf CreatePropertyViewModel).ToArray()

        OnPropertyChanged(NameOf(Properties))
        OnPropertyChanged(NameOf(SerializedDataSize))

        ' The rebuilt list may differ in dirtiness, so IsDirty is recomputed.
        UpdateIsDirty()

    End Sub

    Public Sub Save()

        _properties.ToList().ForEach(Sub(x) x.Save())

    End Sub

    Protected Overrides Sub OnDispose()

        DisposeProperties()

        MyBase.OnDispose()

    End Sub

    Private Sub UpdateIsDirty()
        IsDirty = Properties.Any(Function(x) x.IsDirty)
    End Sub

    Private Sub DisposeProperties()

        If (_properties IsNot Nothing) Then
            _properties.ToList().ForEach(Sub(x)
                                             RemoveHandler x.PropertyChanged, AddressOf OnPropPropertyChanged
                                             x.Dispose()
                                         End Sub)
        End If

    End Sub

    Private Function CreatePropertyViewModel(value As FObjectPropertyAdapterBase) As PropertyViewModelBase

        ' Top-level properties are created with Nothing as their parent info.
        Dim vm = PropertyFactory.Create(value, Nothing, _dialogService, Me)
        AddHandler vm.PropertyChanged, AddressOf OnPropPropertyChanged

        Return vm

    End Function

    Private Sub OnPropPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If (e.PropertyName = NameOf(PropertyViewModelBase.IsDirty)) Then
            ' Recomputing over all properties keeps IsDirty true while any property is still
            ' dirty.
            UpdateIsDirty()
        ElseIf (e.PropertyName = NameOf(PropertyViewModelBase.SizeDiff)) Then
            OnPropertyChanged(NameOf(SizeDiff))
        End If
    End Sub

End Class
End Namespace
