' Shows a mesh's distinct material references as editable "Material" entries and keeps them in
' sync with the mesh manager. Refresh clears the list, rebuilds it from
' GetUniqueMaterialReferences, and records any failure in ErrorMessage. Each entry's reference
' editor calls EditMeshMaterial, which forwards the old and new reference to the manager. The
' whole list is rebuilt whenever the manager raises MeshSectionMaterialUpdated. The subscription
' is removed in OnDispose so the manager no longer holds this view model.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Explorer.Packages.Objects.ValueEditors
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Utils

Namespace Packages.Objects.Meshes
    Public Class MaterialsViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Private ReadOnly _manager As IMeshManager
        Private ReadOnly _value As IMeshAdapter
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private _errorMessage As String

        Public Sub New(value As IMeshAdapter, package As IPackageAdapter, dialogService As IPackageDialogService, manager As IMeshManager)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _value = value
            _package = package
            _manager = manager
            _dialogService = dialogService

            ' The first build runs before subscribing, so the event cannot trigger it. The manager
            ' must be non-null here, or AddHandler throws.
            Refresh()
            AddHandler _manager.MeshSectionMaterialUpdated, AddressOf OnMeshSectionMaterialUpdated
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Materials"
            End Get
        End Property

        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(value As String)
                ' VB string equality treats Nothing and "" as equal, so going from Nothing to ""
                ' raises nothing. HasError is raised alongside ErrorMessage because it is derived
                ' from it.
                If value = _errorMessage Then
                    Return
                End If

                _errorMessage = value
                OnPropertyChanged(NameOf(ErrorMessage))
                OnPropertyChanged(NameOf(HasError))
            End Set
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return (Not String.IsNullOrEmpty(ErrorMessage))
            End Get
        End Property

        Protected Overrides Sub OnDispose()
            If _manager IsNot Nothing Then
                RemoveHandler _manager.MeshSectionMaterialUpdated, AddressOf OnMeshSectionMaterialUpdated
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub Refresh()
            ' Clearing the message first means a successful rebuild hides the error from an
            ' earlier failed one.
            ErrorMessage = Nothing
            Clear()

            Try
                For Each material In _value.GetUniqueMaterialReferences()
                    ' EditMeshMaterial is the change callback, so picking a new material goes
                    ' through the manager rather than altering this list directly.
                    Dim valueVm = New ObjectReferenceViewModel(material, UConstants.Material, _package, _dialogService, AddressOf EditMeshMaterial)
                    _properties.Add(New NamedEditableValueViewModel("Material", valueVm, True))
                Next
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try

            ' This runs even after an exception, so references read before the failure still
            ' appear.
            InitProperties()
        End Sub

        Private Sub EditMeshMaterial(oldRef As Integer, newRef As Integer)
            _manager.EditMeshMaterial(oldRef, newRef)
        End Sub

        ''' <summary>
        ''' Any section material change rebuilds the entire list; the event data is ignored.
        ''' </summary>
        Private Sub OnMeshSectionMaterialUpdated(sender As Object, e As EventArgs)
            Refresh()
        End Sub
    End Class
End Namespace
