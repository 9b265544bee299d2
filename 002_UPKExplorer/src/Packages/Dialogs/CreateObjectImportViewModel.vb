' Backs a dialog for creating or editing an object import entry in a package. The entry is built
' from a package name, a type name, an object name and an owner reference. The three names are
' edited as text through name pickers and are only turned into name indices when the dialog is
' confirmed. The owner is picked as an object reference and stored at once. The value-taking
' constructor switches the dialog into edit mode, where Open stays disabled until something
' differs from the import that was passed in.
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Dialogs
Public Class CreateObjectImportViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _package As IPackageAdapter
    ''' <summary>
    ''' Nothing when creating a new import; its presence decides IsNew and whether
    ''' OpenCommandCanExecute demands a change.
    ''' </summary>
    Private ReadOnly _value As IObjectImportAdapter
    Private ReadOnly _nameManager As INameManager

    ''' <summary>
    ''' Set once the owner picker is confirmed, even if the same reference is picked again, so an
    ''' owner-only edit still enables Open.
    ''' </summary>
    Private _isOwnerUpdated As Boolean

    ''' <summary>
    ''' Chains to the other constructor first, so _package, the commands and the defaults exist
    ''' before the import's values overwrite them; the GetObjectReferenceString call below relies on
    ''' _package having been set there.
    ''' </summary>
    Public Sub New(package As IPackageAdapter, value As IObjectImportAdapter, packageDialogService As IPackageDialogService)
        Me.New(package, packageDialogService)

        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        _value = value
        _PackageName = value.Value.PackageName
        _TypeName = value.Value.TypeName
        _Name = value.Value.Name
        _OwnerRef = value.Value.Owner.Index

        ' The editable strings start as the import's current text, and OpenCommandCanExecute
        ' compares them with these same ToString results to detect an edit.
        _packageValueString = value.PackageName.ToString()
        _typeValueString = value.TypeName.ToString()
        _nameValueString = value.Name.ToString()
        _OwnerValueString = _package.GetObjectReferenceString(OwnerRef)
        ' An empty lookup result is shown with the raw index instead, e.g. an owner index of 7
        ' with no match displays "Invalid object reference 7".
        If String.IsNullOrEmpty(OwnerValueString) Then
            _OwnerValueString = $"Invalid object reference {OwnerRef}"
        End If
    End Sub

    Public Sub New(package As IPackageAdapter, packageDialogService As IPackageDialogService)
        If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
        _package = package
        _nameManager = packageDialogService.NameManager


        ' Defaults for a new import: NameIndex -1 marks each name as unset, the owner text reads
        ' [NULL], and OwnerRef keeps the Integer default 0.
        Me._OwnerValueString = "[NULL]"
        Me._PackageName = New UNameIndex() With {.NameIndex = -1}
        Me._TypeName = New UNameIndex() With {.NameIndex = -1}
        Me._Name = New UNameIndex() With {.NameIndex = -1}

        _EditPackageCommand = New AsyncRelayCommand(AddressOf EditPackageCommandExecute)
        _EditTypeCommand = New AsyncRelayCommand(AddressOf EditTypeCommandExecute)
        _EditNameCommand = New AsyncRelayCommand(AddressOf EditNameCommandExecute)
        _EditOwnerCommand = New AsyncRelayCommand(AddressOf EditOwnerCommandExecute)
    End Sub

    Private _EditPackageCommand As ICommand
    Private _EditTypeCommand As ICommand
    Private _EditNameCommand As ICommand
    Private _EditOwnerCommand As ICommand

    Public ReadOnly Property EditPackageCommand As ICommand
        Get
            Return _EditPackageCommand
        End Get
    End Property
    Public ReadOnly Property EditTypeCommand As ICommand
        Get
            Return _EditTypeCommand
        End Get
    End Property
    Public ReadOnly Property EditNameCommand As ICommand
        Get
            Return _EditNameCommand
        End Get
    End Property
    Public ReadOnly Property EditOwnerCommand As ICommand
        Get
            Return _EditOwnerCommand
        End Get
    End Property

    Public _packageValueString As String
    Public _typeValueString As String
    Public _nameValueString As String

    Public Property PackageValueString() As String
        Get
            Return _packageValueString
        End Get
        Set(value As String)
            ' VB string inequality treats Nothing and an empty string as equal, so switching
            ' between them raises no notification.
            If value <> _packageValueString Then
                _packageValueString = value
                OnPropertyChanged("PackageValueString")
            End If
        End Set
    End Property
    Public Property TypeValueString() As String
        Get
            Return _typeValueString
        End Get
        Set(value As String)
            If value <> _typeValueString Then
                _typeValueString = value
                OnPropertyChanged("TypeValueString")
            End If
        End Set
    End Property
    Public Property NameValueString() As String
        Get
            Return _nameValueString
        End Get
        Set(value As String)
            If value <> _nameValueString Then
                _nameValueString = value
                OnPropertyChanged("NameValueString")
            End If
        End Set
    End Property

    Private _OwnerValueString As String
    Public ReadOnly Property OwnerValueString As String
        Get
            Return _OwnerValueString
        End Get
    End Property

    Private _PackageName As UNameIndex
    Private _TypeName As UNameIndex
    Private _Name As UNameIndex
    Private _OwnerRef As Integer

    Public ReadOnly Property PackageName As UNameIndex
        Get
            Return _PackageName
        End Get
    End Property

    Public ReadOnly Property [TypeName] As UNameIndex
        Get
            Return _TypeName
        End Get
    End Property

    Public ReadOnly Property [Name] As UNameIndex
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property OwnerRef As Integer
        Get
            Return _OwnerRef
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return _value Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Converts the edited strings into name indices through the name manager, which may add names,
    ''' before the base open step runs; OwnerRef needs no conversion because the owner picker
    ''' already stored it.
    ''' </summary>
    Protected Overrides Sub OpenCommandExecute()
        _PackageName = _nameManager.GetOrCreateName(_packageValueString)
        _TypeName = _nameManager.GetOrCreateName(_typeValueString)
        _Name = _nameManager.GetOrCreateName(_nameValueString)
        MyBase.OpenCommandExecute()
    End Sub

    ''' <summary>
    ''' All three strings must be non-empty. When editing, there must also be a difference:
    ''' unchanged strings with no owner pick give False, and changing only the type text gives True.
    ''' </summary>
    Protected Overrides Function OpenCommandCanExecute() As Boolean
        Dim result As Boolean = Not String.IsNullOrEmpty(_packageValueString) AndAlso
                    Not String.IsNullOrEmpty(_typeValueString) AndAlso
                    Not String.IsNullOrEmpty(_nameValueString)

        If _value IsNot Nothing Then
            result = result AndAlso
                (_packageValueString <> _value.PackageName.ToString() OrElse
                 _typeValueString <> _value.TypeName.ToString() OrElse
                 _nameValueString <> _value.Name.ToString() OrElse _isOwnerUpdated)
        End If

        Return result
    End Function

    Private Async Function EditPackageCommandExecute() As Task
        ' The picker is seeded with the index held in PackageName, which changes only in
        ' OpenCommandExecute, so reopening it starts from the dialog's initial value rather than
        ' the last pick.
        Dim vm As New SelectNames.MainViewModel(_package.Names.Names, Me.PackageName.NameIndex, Me.PackageName.Suffix, True, True)
        Await ShowDialogAsync(vm)
        ' Cancelling or selecting nothing leaves the current text as it was.
        If vm.IsCancelled Then Return
        If vm.SelectedItem Is Nothing Then Return

        PackageValueString = vm.Preview
    End Function

    Private Async Function EditTypeCommandExecute() As Task
        Dim vm As New SelectNames.MainViewModel(_package.Names.Names, Me.TypeName.NameIndex, Me.TypeName.Suffix, True, True)
        Await ShowDialogAsync(vm)
        If vm.IsCancelled Then Return
        If vm.SelectedItem Is Nothing Then Return

        TypeValueString = vm.Preview
    End Function


    Private Async Function EditNameCommandExecute() As Task
        Dim vm As New SelectNames.MainViewModel(_package.Names.Names, Me.Name.NameIndex, Me.Name.Suffix, True, True)
        Await ShowDialogAsync(vm)
        If vm.IsCancelled Then Return
        If vm.SelectedItem Is Nothing Then Return

        NameValueString = vm.Preview
    End Function

    Private Async Function EditOwnerCommandExecute() As Task
        ' Passes the current OwnerRef so the picker opens on it; for a new import that is 0.
        Dim vm As New SelectObjectReferences.MainViewModel(_package, OwnerRef, Nothing)
        Await ShowDialogAsync(vm)
        If vm.IsCancelled Then Return
        ' Stores the picked reference directly and looks up its display string again, with the
        ' same fallback text as the constructor.
        _OwnerRef = vm.Value
        _OwnerValueString = _package.GetObjectReferenceString(vm.Value)
        If String.IsNullOrEmpty(_OwnerValueString) Then
            _OwnerValueString = $"Invalid object reference {vm.Value}"
        End If
        OnPropertyChanged("OwnerValueString")
        Me._isOwnerUpdated = True
    End Function
End Class
End Namespace
