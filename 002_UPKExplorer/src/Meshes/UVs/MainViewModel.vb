' Lists the distinct materials of one mesh for the UV view. Refresh disposes the previous material
' view models, builds one per unique material reference, and selects the first, which starts that
' material's asynchronous initialisation. A failure while reading references becomes ErrorMessage
' rather than an exception. Disposal goes through the same Clear path, so the material view models
' are disposed when the list is dropped.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes.UVs

    Public Class MainViewModel
        Inherits ViewModelBase

        Private ReadOnly _value As IMeshAdapter

        Public Sub New(value As IMeshAdapter)
            MyBase.New()
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _value = value

            Refresh()
        End Sub

        Private ReadOnly _materials As New ObjectModel.ObservableCollection(Of MaterialViewModel)

        Public ReadOnly Property Materials As IEnumerable(Of MaterialViewModel)
            Get
                Return _materials
            End Get
        End Property

        Private _selectedMaterial As MaterialViewModel

        Public Property SelectedMaterial As MaterialViewModel
            Get
                Return _selectedMaterial
            End Get
            Set(value As MaterialViewModel)
                ' InitializeAsync is started without being awaited, so the setter returns at once
                ' while loading continues; setting the same instance again does nothing.
                If Not ReferenceEquals(value, _selectedMaterial) Then
                    _selectedMaterial = value
                    If _selectedMaterial IsNot Nothing Then
                        _selectedMaterial.InitializeAsync()
                    End If
                    OnPropertyChanged(NameOf(SelectedMaterial))
                End If
            End Set
        End Property

        Public ReadOnly Property IsSingleMaterial As Boolean
            Get
                ' True for zero or one material, so an empty list also counts as single.
                Return Materials.Count() <= 1
            End Get
        End Property

        Private _errorMessage As String
        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between them raises no notification; HasError is False for both.
                If value <> _errorMessage Then
                    _errorMessage = value

                    OnPropertyChanged(NameOf(ErrorMessage))
                    OnPropertyChanged(NameOf(HasError))
                End If
            End Set
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property

        Protected Sub Refresh()
            ErrorMessage = Nothing
            Clear()
            Try
                Dim references = _value.GetUniqueMaterialReferences()
                For Each x In references
                    _materials.Add(New MaterialViewModel(x, _value))
                Next

                ' The setter starts the first material's initialisation and announces it.
                SelectedMaterial = Materials.FirstOrDefault()
                OnPropertyChanged(NameOf(IsSingleMaterial))
            Catch ex As Exception
                ' Materials added before the failure stay in the list.
                ErrorMessage = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Disposes each material before emptying the list.
        ''' </summary>
        Private Sub Clear()
            If _materials IsNot Nothing Then
                For Each x In _materials
                    x.Dispose()
                Next
                _materials.Clear()
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            Clear()

            MyBase.OnDispose()
        End Sub
    End Class

End Namespace
