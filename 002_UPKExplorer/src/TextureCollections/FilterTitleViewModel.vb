' Keeps a tri-state check box in step with a group of FilterViewModel children. The constructor
' subscribes to each child's PropertyChanged and computes the initial state. Any later child
' change recomputes it as True when all children are checked, False when none are, and Nothing
' when they are mixed. Setting IsChecked to True or False pushes that value to every child, while
' _isUpdating suppresses the recomputation that each child change would otherwise trigger.
' Disposal unsubscribes from and disposes every child.
Imports EVBENIA.Presentation

Namespace TextureCollections
Public Class FilterTitleViewModel
    Inherits ViewModelBase

    Private ReadOnly _name As String
    Private ReadOnly _isFirst As Boolean
    Private _filters As List(Of FilterViewModel)
    ''' <summary>
    ''' Set only while the setter pushes a value to the children, so their change events do not
    ''' overwrite the value just assigned.
    ''' </summary>
    Private _isUpdating As Boolean
    Private _isChecked As Boolean?

    Public Sub New(name As String, filters As IEnumerable(Of FilterViewModel), isFirst As Boolean)
        _name = name
        _filters = filters.ToList()
        _filters.ForEach(Sub(x) AddHandler x.PropertyChanged, AddressOf OnFilterPropertyChanged)
        _isFirst = isFirst

        UpdateIsChecked()
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public Property IsChecked() As Boolean?
        Get
            Return _isChecked
        End Get
        Set(ByVal value As Boolean?)

            If Nullable.Compare(_isChecked, value) <> 0 Then
                _isChecked = value

                ' Nothing leaves the children untouched; only a definite value is cascaded.
                If value.HasValue Then
                    _isUpdating = True
                    _filters.ForEach(Sub(x) x.IsChecked = value.Value)
                    _isUpdating = False
                End If

                OnPropertyChanged(NameOf(IsChecked))
                OnPropertyChanged(NameOf(IsIndeterminate))
            End If
        End Set
    End Property

    Public ReadOnly Property IsIndeterminate() As Boolean
        Get
            Return _isChecked Is Nothing
        End Get
    End Property

    Public ReadOnly Property IsFirst() As Boolean
        Get
            Return _isFirst
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        _filters.ForEach(
            Sub(x)
                RemoveHandler x.PropertyChanged, AddressOf OnFilterPropertyChanged
                x.Dispose()
            End Sub)
        _filters = Nothing

        MyBase.OnDispose()
    End Sub

    Private Sub OnFilterPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If Not _isUpdating Then
            UpdateIsChecked()
        End If
    End Sub

    Private Sub UpdateIsChecked()
        ' All returns True on an empty list, so a title with no filters reads as checked rather
        ' than indeterminate.
        If _filters.All(Function(x) x.IsChecked) Then
            _isChecked = True
        ElseIf _filters.All(Function(x) Not x.IsChecked) Then
            _isChecked = False
        Else
            _isChecked = Nothing
        End If

        OnPropertyChanged(NameOf(IsChecked))
        OnPropertyChanged(NameOf(IsIndeterminate))
    End Sub

End Class
End Namespace
