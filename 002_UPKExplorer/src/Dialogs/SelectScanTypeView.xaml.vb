' Dialog for choosing which kind of package content to scan, offering six labelled options and
' turning the chosen label into a ScanPackageType through GetValue. The same readonly label fields
' fill the list and drive the mapping, and the first label, Tables, is preselected so the open
' command starts enabled.
Imports EVBENIA.Presentation.Dialogs

Namespace Dialogs
Public Class SelectScanTypeView

End Class

Public Class SelectScanTypeViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _tables As String = "Tables"
    Private ReadOnly _textures As String = "Textures"
    Private ReadOnly _materials As String = "Materials"
    Private ReadOnly _materialInstanceConstants As String = "Material instance constants"
    Private ReadOnly _staticMeshes As String = "Static meshes"
    Private ReadOnly _skeletalMeshes As String = "Skeletal meshes"
    Private ReadOnly _scanTypes As List(Of String)
    Private _selectedScanType As String

    Public Sub New()
        _scanTypes = New List(Of String)()
        _scanTypes.Add(_tables)
        _scanTypes.Add(_textures)
        _scanTypes.Add(_materials)
        _scanTypes.Add(_materialInstanceConstants)
        _scanTypes.Add(_staticMeshes)
        _scanTypes.Add(_skeletalMeshes)
        ' Preselects "Tables"; OpenCommandCanExecute stays true unless the selection is set to
        ' Nothing.
        _selectedScanType = _scanTypes.First()
    End Sub

    Public ReadOnly Property ScanTypes() As IEnumerable(Of String)
        Get
            Return _scanTypes
        End Get
    End Property

    Public Property SelectedScanType() As String
        Get
            Return _selectedScanType
        End Get
        Set(ByVal value As String)
            ' Notifies only on a real change, so rebinding the same label raises no
            ' PropertyChanged.
            If value <> _selectedScanType Then
                _selectedScanType = value
                OnPropertyChanged("SelectedScanType")
            End If
        End Set
    End Property

    Public Function GetValue() As ScanPackageType
        ' Labels are tested in the order tables, skeletal meshes, static meshes, materials,
        ' material instance constants; a string matching none of them, including "Textures"
        ' itself, falls through to Textures.
        If _selectedScanType = _tables Then
            Return ScanPackageType.Tables
        Else
            If _selectedScanType = _skeletalMeshes Then
                Return ScanPackageType.SkeletalMeshes
            Else
                If _selectedScanType = _staticMeshes Then
                    Return ScanPackageType.StaticMeshes
                Else

                    If _selectedScanType = _materials Then
                        Return ScanPackageType.Materials
                    Else
                        If _selectedScanType = _materialInstanceConstants Then
                            Return ScanPackageType.MaterialInstanceConstants
						Else
							Return ScanPackageType.Textures
						End If
					End If
                End If
			End If
        End If
    End Function

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        Return _selectedScanType IsNot Nothing
    End Function
End Class
End Namespace
