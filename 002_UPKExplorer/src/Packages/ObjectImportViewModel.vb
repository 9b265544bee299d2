' Wraps one object-import table entry so it can be shown and edited as a row. The constructor
' caches display strings and the entry size, snapshots copies of the name indices and the owner
' index, and wires the edit command. Editing opens a dialog from the dialog service. On confirm it
' writes the new values straight into the adapter, refreshes the cached strings and marks the row
' dirty. RestoreValue writes the snapshot back through the same Update path. GetEntryUpdate
' packages the current value with its index and new flag for a patch.
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports System.Threading.Tasks
Imports UPK.Utils.Packages
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches

Namespace Packages
Public Class ObjectImportViewModel
    Inherits TableItemViewModelBase

    Private ReadOnly _dialogService As IPackageDialogService
    Private ReadOnly _value As IObjectImportAdapter
    Private ReadOnly _profile As PackageProfiles.IPackageProfile

    Private _PackageName As String
    Private _TypeName As String
    Private _Name As String
    Private _OwnerRef As String
    Private _OwnerName As String

    Private _EntrySize As Integer
    Private _EditCommand As ICommand
    ''' <summary>
    ''' The values at load, for undo. Copies, because the adapter's name adapters update the loaded
    ''' name indices in place.
    ''' </summary>
    Private ReadOnly _original As (PackageName As UNameIndex, TypeName As UNameIndex, Name As UNameIndex, OwnerRef As Integer)

    Public Sub New(index As Integer, value As IObjectImportAdapter, profile As PackageProfiles.IPackageProfile, dialogService As IPackageDialogService, isNew As Boolean)
        MyBase.New(index, isNew)
        If value Is Nothing Then Throw New ArgumentNullException("value")
        If dialogService Is Nothing Then Throw New ArgumentNullException("dialogService")
        If profile Is Nothing Then Throw New ArgumentNullException("profile")

        _value = value
        _dialogService = dialogService
        _profile = profile
        ' The display strings are cached in fields rather than read live. Any change made to the
        ' adapter must be followed by RefreshStringValues, or the view shows stale text.
        RefreshStringValues(value, profile)
        ' Computed only here, so EntrySize reflects the entry as loaded and is not recalculated
        ' after an edit.
        _EntrySize = CInt(value.Value.GetCalculatedLocalDataSize(profile))
        ' The owner is kept only as its integer index; RestoreValue rebuilds the reference from it
        ' with UObjectReference.Create.
        _original = (value.Value.PackageName.Clone(), value.Value.TypeName.Clone(), value.Value.Name.Clone(), value.Value.Owner.Index)
        EditCommand = New AsyncRelayCommand(AddressOf EditCommandExecute)
    End Sub

    Public ReadOnly Property PackageName As String
        Get
            Return _PackageName
        End Get
    End Property

    Public ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property OwnerRef As String
        Get
            Return _OwnerRef
        End Get
    End Property

    Public ReadOnly Property OwnerName As String
        Get
            Return _OwnerName
        End Get
    End Property

    Public Overrides ReadOnly Property EntrySize As Integer
        Get
            Return _EntrySize
        End Get
    End Property

    Public Property EditCommand As ICommand
        Get
            Return _EditCommand
        End Get
        Set(value As ICommand)
            _EditCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the adapter's current value, so any applied edits or a restore are already included.
    ''' </summary>
    Public Function GetEntryUpdate() As TableEntryUpdate(Of FObjectImport)
        Return New TableEntryUpdate(Of FObjectImport)(Index, _value.Value, IsNew)
    End Function

    ''' <summary>
    ''' Only clears the flag: edits were already written into the adapter when the edit dialog was
    ''' confirmed.
    ''' </summary>
    Public Overrides Sub Save()
        IsDirty = False
    End Sub

    Protected Overrides Sub RestoreValue()
        ' Clones the snapshot again so that later in-place updates through the adapter cannot
        ' alter the stored originals, which lets a restore be repeated.
        _value.Update(_original.PackageName.Clone(), _original.TypeName.Clone(), _original.Name.Clone(), UObjectReference.Create(_original.OwnerRef))
        RefreshStringValues(_value, _profile)
    End Sub

    Private Sub RefreshStringValues(value As IObjectImportAdapter, profile As PackageProfiles.IPackageProfile)
        _PackageName = value.PackageName.ToString()
        _TypeName = value.TypeName.ToString()
        _Name = value.Name.ToString()
        ' With no owner the column shows UConstants.Null. Otherwise it shows the reference type's
        ' name followed by the index in brackets, e.g. index 3 gives "<type>[3]".
        If value.Owner.ReferenceType = ReferenceType.None Then
            _OwnerRef = UConstants.Null
        Else
            _OwnerRef = $"{value.Owner.ReferenceType}[{value.Owner.Index}]"
        End If
        _OwnerName = value.Owner.ReferenceGroupPath
        ' The backing fields are set directly, so each bound property must be announced by hand.
        OnPropertyChanged("PackageName")
        OnPropertyChanged("TypeName")
        OnPropertyChanged("Name")
        OnPropertyChanged("OwnerRef")
        OnPropertyChanged("OwnerName")
    End Sub

    ''' <summary>
    ''' A cancelled dialog leaves the adapter, the cached strings and the dirty flag untouched.
    ''' </summary>
    Private Async Function EditCommandExecute() As Task
        Dim dialogVm = _dialogService.CreateEditObjectImportViewModel(_value)
        Await _dialogService.ShowDialogAsync(dialogVm)
        If Not dialogVm.IsCancelled Then
            Dim ownerRef = UObjectReference.Create(dialogVm.OwnerRef)
            _value.Update(dialogVm.PackageName, dialogVm.TypeName, dialogVm.Name, ownerRef)
            RefreshStringValues(_value, _profile)
            IsDirty = True
        End If
    End Function
End Class
End Namespace
