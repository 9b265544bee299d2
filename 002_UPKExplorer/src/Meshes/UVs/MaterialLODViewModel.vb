' Builds the UV data for one material within one mesh LOD. InitializeAsync keeps only the sections
' whose material reference index matches this material. It then creates and awaits one
' UVSetViewModel per UV channel, and records the section and triangle counts. Setup runs once, and
' failures end up in ErrorMessage instead of being thrown. Disposal passes on to the UV set
' models.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes.UVs
Public Class MaterialLODViewModel
    Inherits ViewModelBase

    Private ReadOnly _materialRef As IObjectReferenceAdapter
    Private ReadOnly _lod As IMeshLODAdapter
    Private _isInitialized As Boolean

    Public ReadOnly Property MeshSectionsCount As Integer
    Public ReadOnly Property FaceCount As Integer
    Public ReadOnly Property LODIndex As Integer
    Public ReadOnly Property UVSets As IEnumerable(Of UVSetViewModel)

    Public ReadOnly Property ErrorMessage As String

    Public ReadOnly Property HasError As Boolean
        Get
            Return Not String.IsNullOrEmpty(ErrorMessage)
        End Get
    End Property

    Sub New(materialRef As IObjectReferenceAdapter, lod As IMeshLODAdapter, lodIndex As Integer)
        _materialRef = materialRef
        _lod = lod
        Me.LODIndex = lodIndex
    End Sub

    Protected Overrides Sub OnDispose()
        If UVSets IsNot Nothing Then
            UVSets.ToList().ForEach(Sub(x) x.Dispose())
        End If

        MyBase.OnDispose()
    End Sub

    Public Async Function InitializeAsync() As Task
        If _isInitialized Then
            Return
        End If

        Try
            If _lod IsNot Nothing Then
                ' A section with no material reference compares to Nothing, which Where treats as
                ' false, so that section is dropped.
                Dim sections = _lod.GetMeshSections().Where(Function(x) x.MaterialReference?.Index = _materialRef.Index).ToArray()
                Dim uvSetViewModels = New List(Of UVSetViewModel)

                ' With a UVSetCount of 0 the loop is skipped and UVSets becomes an empty list.
                For channelIndex As Integer = 0 To _lod.UVSetCount - 1
                    Dim uvset = New UVSetViewModel(channelIndex, sections)
                    Await uvset.InitializeAsync()

                    uvSetViewModels.Add(uvset)
                Next

                _UVSets = uvSetViewModels
                _MeshSectionsCount = sections.Count
                ' Integer division counts whole triangles: 9 indices give 3 faces, and 10 still
                ' give 3.
                _FaceCount = sections.Sum(Function(x) x.TriangleIndices.Count() \ 3)
            End If
        Catch ex As Exception
            ' The fields are assigned only after the loop, so on failure UVSets stays Nothing and
            ' both counts stay 0.
            _ErrorMessage = ex.Message

            OnPropertyChanged(NameOf(ErrorMessage))
        End Try

        OnPropertyChanged(NameOf(UVSets))
        OnPropertyChanged(NameOf(MeshSectionsCount))
        OnPropertyChanged(NameOf(FaceCount))

        ' The flag is set after a failure too, so a failed setup is never retried.
        _isInitialized = True
    End Function
End Class
End Namespace
