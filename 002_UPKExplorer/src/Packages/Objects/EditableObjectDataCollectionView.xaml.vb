' Provides a user-control code-behind and two view-model bases for editable object data. The value
' base tracks a dirty flag and a size change and raises notifications only on real changes. The
' collection base sums its children's row counts and recomputes its own dirty flag and size change
' whenever a child reports either. Saving and disposing cascade to the children. Subclasses must
' fill _properties and then call InitProperties, or child changes are not aggregated.
Imports EVBENIA.Presentation
Imports System.Windows.Controls

Namespace Packages.Objects
Public Class EditableObjectDataCollectionView
    Inherits UserControl
End Class

Public MustInherit Class EditableObjectDataCollectionViewModelBase
    Inherits EditableObjectDataViewModelBase

    Protected ReadOnly _properties As List(Of EditableObjectDataViewModelBase) = New List(Of EditableObjectDataViewModelBase)

    Protected Sub New()
    End Sub

    Public ReadOnly Property Properties As IEnumerable(Of EditableObjectDataViewModelBase)
        Get
            Return _properties
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' An empty collection has 0 rows.
            Return _properties.Sum(Function(x) x.RowCount)
        End Get
    End Property

    ''' <summary>
    ''' Only attaches handlers; calling it twice attaches each handler twice.
    ''' </summary>
    Public Sub InitProperties()
        _properties.ForEach(Sub(x)
                                AddHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                            End Sub)
    End Sub

    Protected Overrides Sub OnSave()
        ' Each child's Save runs OnSave only if that child is dirty.
        _properties.ForEach(Sub(x) x.Save)
    End Sub

    Protected Overrides Sub OnDispose()
        Clear()
        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Detaches the handler before disposing, so a child's disposal cannot trigger recomputation on
    ''' this collection.
    ''' </summary>
    Protected Overridable Sub Clear()
        _properties.ForEach(Sub(x)
                                RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                                x.Dispose()
                            End Sub)
        _properties.Clear()
    End Sub

    Private Sub OnItemPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsDirty" Then
            ' Recomputed from all children rather than the sender, so the collection stays dirty
            ' while any child is. Size changes of +4 and -2 give 2.
            IsDirty = _properties.Any(Function(x) x.IsDirty)
        ElseIf e.PropertyName = "SizeDiff" Then
            SizeDiff = _properties.Sum(Function(x) x.SizeDiff)
        End If
    End Sub
End Class

Public MustInherit Class EditableObjectDataViewModelBase
    Inherits ViewModelBase

    Private _isDirty As Boolean
    Private _sizeDiff As Integer

    Public MustOverride ReadOnly Property DataType As String

    Public MustOverride ReadOnly Property RowCount As Integer

    Protected Sub New()

    End Sub

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            If value <> _isDirty Then
                _isDirty = value
                OnPropertyChanged("IsDirty")
            End If
        End Set
    End Property

    Public Property SizeDiff As Integer
        Get
            Return _sizeDiff
        End Get
        Set(value As Integer)
            If value <> _sizeDiff Then
                _sizeDiff = value
                OnPropertyChanged("SizeDiff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' If OnSave throws, IsDirty stays set; SizeDiff is not reset by saving.
    ''' </summary>
    Public Sub Save()
        If IsDirty Then
            OnSave()
            IsDirty = False
        End If
    End Sub

    Protected MustOverride Sub OnSave()
End Class
End Namespace
