' Presents one material of a mesh, with one MaterialLODViewModel for each LOD the mesh reports.
' InitializeAsync builds that list, selects the first LOD, awaits its setup and sets IsSingleLOD.
' Choosing another LOD later through SelectedLOD starts that LOD's setup without waiting for it.
' Each LOD model sets itself up only once, so selecting it again does no new work. Errors are
' stored in ErrorMessage, and disposal passes on to the LOD models.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes.UVs
Public Class MaterialViewModel
    Inherits ViewModelBase

    Private ReadOnly _materialRef As IObjectReferenceAdapter
    Private ReadOnly _mesh As IMeshAdapter
    Private _selectedLOD As MaterialLODViewModel
    Private _isInitialized As Boolean

    Public ReadOnly Property Name As String
    Public ReadOnly Property ReferenceName As String
    Public ReadOnly Property IsSingleLOD As Boolean
    Public ReadOnly Property LODs As IEnumerable(Of MaterialLODViewModel)
    Public Property SelectedLOD As MaterialLODViewModel
        Get
            Return _selectedLOD
        End Get

        Set(value As MaterialLODViewModel)
            If Not ReferenceEquals(_selectedLOD, value) Then
                _selectedLOD = value
                ' The task is not awaited; the LOD model catches its own exceptions and raises its
                ' property changes when it finishes.
                _selectedLOD?.InitializeAsync()

                OnPropertyChanged(NameOf(SelectedLOD))
            End If
        End Set
    End Property

    Public ReadOnly Property ErrorMessage As String

    Public ReadOnly Property HasError As Boolean
        Get
            Return Not String.IsNullOrEmpty(ErrorMessage)
        End Get
    End Property

    Public Sub New(materialRef As IObjectReferenceAdapter, mesh As IMeshAdapter)
        Name = materialRef.ReferenceName
        _materialRef = materialRef
        ReferenceName = materialRef.ToString()
        _mesh = mesh
    End Sub

    Protected Overrides Sub OnDispose()
        If Me.LODs IsNot Nothing Then
            Me.LODs.ToList().ForEach(Sub(x) x.Dispose())
        End If

        MyBase.OnDispose()
    End Sub

    Public Async Function InitializeAsync() As Task
        If _isInitialized Then
            Return
        End If

        Try
            Dim meshLODs = _mesh.GetLODs()

            Dim lodViewModels As New List(Of MaterialLODViewModel)

            If meshLODs IsNot Nothing Then
                For index As Integer = 0 To meshLODs.Count() - 1
                    ' The position in the sequence becomes the LOD model's LODIndex.
                    Dim lod = New MaterialLODViewModel(_materialRef, meshLODs.ElementAtOrDefault(index), index)
                    lodViewModels.Add(lod)
                Next

                _LODs = lodViewModels
                ' Assigning the field skips the setter, so the first LOD's setup is awaited below
                ' instead of being started and left running.
                _selectedLOD = _LODs.FirstOrDefault()

                If _selectedLOD IsNot Nothing Then
                    Await _selectedLOD.InitializeAsync()
                End If
            End If

            ' True when GetLODs returns Nothing or 0 or 1 items; 3 LODs give False. If an
            ' exception comes first, the value stays False.
            _IsSingleLOD = meshLODs Is Nothing OrElse meshLODs.Count() <= 1
        Catch ex As Exception
            _ErrorMessage = ex.Message

            OnPropertyChanged(NameOf(ErrorMessage))
        End Try

        OnPropertyChanged(NameOf(IsSingleLOD))
        OnPropertyChanged(NameOf(LODs))
        OnPropertyChanged(NameOf(SelectedLOD))

        ' Set even after a failure, so a second call returns at once and does not retry.
        _isInitialized = True
    End Function
End Class
End Namespace
