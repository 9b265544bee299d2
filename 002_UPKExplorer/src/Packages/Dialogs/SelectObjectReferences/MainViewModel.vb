' Lets a user pick one object reference from a package as a single signed integer: 0 means none, a
' positive n means export n-1, and a negative -n means import n-1. The constructor builds an
' export list and an import list from the same package and reference, and Content shows the list
' that matches the current choice. IsNull, IsImport and IsExport form one three-way switch derived
' from the sign of Value. Selections in the child lists are turned back into Value through
' SetExportValue and SetImportValue. Open is enabled only when the result differs from the
' starting reference.
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.SelectObjectReferences
    Public Class MainViewModel
        Inherits CancellableDialogViewModelBase

        Private ReadOnly _exports As SelectObjectExportViewModel
        Private ReadOnly _imports As SelectObjectImportViewModel
        ''' <summary>
        ''' Kept so OpenCommandCanExecute can tell whether the choice changed; Nothing means there
        ''' was no starting reference.
        ''' </summary>
        Private ReadOnly _originalReference As Integer?

        Private _content As ViewModelBase
        ''' <summary>
        ''' A Nothing reference is treated as 0, so neither list starts with a selection and Content
        ''' stays Nothing until the user picks an option.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, reference As Integer?, Optional classNameFilter As String = Nothing)
            _originalReference = reference
            Dim ref As Integer = 0
            If reference.HasValue Then
                ref = reference.Value
            End If

            _Value = ref

            ' Both lists receive the same signed value; the export list acts only on positives and
            ' the import list only on negatives, so at most one starts with a selection.
            _exports = New SelectObjectExportViewModel(package, ref, classNameFilter)
            AddHandler _exports.PropertyChanged, AddressOf OnExportsPropertyChanged

            _imports = New SelectObjectImportViewModel(package, ref, classNameFilter)
            AddHandler _imports.PropertyChanged, AddressOf OnImportsPropertyChanged


            ' Example: reference 3 shows the export list with index 2 selected; reference -1 shows
            ' the import list with index 0 selected.
            If ref > 0 Then
                Content = _exports
            ElseIf ref < 0 Then
                Content = _imports
            End If
        End Sub

        ''' <summary>
        ''' Callers can only read this; the class writes the backing field _Value directly. Example
        ''' encodings: export index 4 is 5, import index 2 is -3.
        ''' </summary>
        Public ReadOnly Property Value As Integer
        Public Property IsNull As Boolean
            Get
                Return Value = 0
            End Get
            Set(value As Boolean)
                ' Setting True clears the reference and hides both lists; all three flags are
                ' raised because they share Value and change together.
                If value <> IsNull Then
                    _Value = 0
                    Content = Nothing

                    OnPropertyChanged(NameOf(IsNull))
                    OnPropertyChanged(NameOf(IsImport))
                    OnPropertyChanged(NameOf(IsExport))
                End If
            End Set
        End Property
        Public Property IsImport As Boolean
            Get
                Return Value < 0
            End Get
            Set(value As Boolean)
                ' Switching to imports takes the current import selection, or -1 when none is
                ' selected, so Value turns negative before Content changes.
                If value <> IsImport Then
                    SetImportValue()
                    Content = _imports

                    OnPropertyChanged(NameOf(IsNull))
                    OnPropertyChanged(NameOf(IsImport))
                    OnPropertyChanged(NameOf(IsExport))
                End If
            End Set
        End Property
        Public Property IsExport As Boolean
            Get
                Return Value > 0
            End Get
            Set(value As Boolean)
                ' Switching to exports takes the current export selection, or 1 when none is
                ' selected, so Value turns positive before Content changes.
                If value <> IsExport Then
                    SetExportValue()
                    Content = _exports

                    OnPropertyChanged(NameOf(IsNull))
                    OnPropertyChanged(NameOf(IsImport))
                    OnPropertyChanged(NameOf(IsExport))
                End If
            End Set
        End Property

        Public Property Content As ViewModelBase
            Get
                Return _content
            End Get
            Private Set(value As ViewModelBase)
                ' The reference comparison avoids raising a Content change when the same list is
                ' assigned again.
                If Not ReferenceEquals(value, _content) Then
                    _content = value
                    OnPropertyChanged(NameOf(Content))
                End If
            End Set
        End Property

        Protected Overrides Sub OnDispose()
            ' Handlers are removed before each child is disposed, so the children's events no
            ' longer hold a reference back to this view model.
            If _exports IsNot Nothing Then
                RemoveHandler _exports.PropertyChanged, AddressOf OnExportsPropertyChanged
                _exports.Dispose()
            End If

            If _imports IsNot Nothing Then
                RemoveHandler _imports.PropertyChanged, AddressOf OnImportsPropertyChanged
                _imports.Dispose()
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub OnImportsPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' Only a non-null import selection is written to Value; clearing the selection keeps
            ' the previous Value.
            If e.PropertyName = NameOf(_imports.SelectedItem) Then
                If _imports?.SelectedItem IsNot Nothing Then
                    SetImportValue()
                End If
            End If
        End Sub

        ''' <summary>
        ''' With nothing selected, -1 stands for the first import; otherwise index 2 gives -3.
        ''' </summary>
        Private Sub SetImportValue()
            If _imports.SelectedItem Is Nothing Then
                _Value = -1
            Else
                Dim index As Integer = _imports.SelectedItem.Index
                _Value = -1 * (index + 1)
            End If
        End Sub

        Private Sub OnExportsPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(_exports.SelectedItem) Then
                ' A cleared export selection, or one made while exports is not the active
                ' option, keeps the previous Value.
                If _exports?.SelectedItem IsNot Nothing AndAlso IsExport Then
                    SetExportValue()
                End If
            End If
        End Sub

        ''' <summary>
        ''' With nothing selected, 1 stands for the first export; otherwise index 4 gives 5.
        ''' </summary>
        Private Sub SetExportValue()
            If _exports.SelectedItem Is Nothing Then
                _Value = 1
            Else
                Dim index As Integer = _exports.SelectedItem.Index
                _Value = index + 1
            End If
        End Sub

        ''' <summary>
        ''' With a starting reference, Open is enabled only after Value moves away from it (original
        ''' 5 with Value 5 gives False); without one it is always enabled, including when Value is
        ''' 0.
        ''' </summary>
        Protected Overrides Function OpenCommandCanExecute() As Boolean
            If _originalReference IsNot Nothing Then
                Return Not _Value = _originalReference.Value
            End If
            Return True
        End Function
    End Class
End Namespace
