' Backs the dialog shown when objects are imported into a package. It combines a header (source
' name, target path and name) with two collections that resolve the incoming name entries and
' object reference entries against the target package. The dialog listens to each collection's
' PropertyChanged and recomputes a cached resolved flag whenever one reports "IsResolved". Open is
' allowed only while both collections are resolved and the header is valid. After confirmation,
' callers read the chosen mappings through GetNameRemappings and GetObjectReferenceRemappings.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports UPK.Explorer.Packages.Dialogs.SelectNames
Imports UPK.Explorer.Packages.Dialogs.SelectObjectReferences
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
Public Class MainViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _header As ObjectImportHeaderViewModel
    Private _names As NameCollectionViewModel
    Private _objReferences As ObjectReferenceCollectionViewModel

    Public Sub New(package As IPackageAdapter,
                   sourceObjectName As String, targetPath As String, targetName As String, canRename As Boolean,
                   parentPackageName As String,
                   names As IEnumerable(Of NameEntryExport),
                   objectReferences As IEnumerable(Of ObjectReferenceEntryExport),
                   packageDialogService As IPackageDialogService)
        _header = New ObjectImportHeaderViewModel(sourceObjectName, targetPath, targetName, canRename)
        ' The dialog passes itself as the dialog displayer, so pickers opened by rows in either
        ' collection are shown through it.
        _names = New NameCollectionViewModel(package, names, parentPackageName, Me, packageDialogService)
        AddHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
        _objReferences = New ObjectReferenceCollectionViewModel(package, objectReferences, parentPackageName, Me)
        AddHandler _objReferences.PropertyChanged, AddressOf OnObjRefPropertyChanged
        ' Set once from the incoming sequences and never updated, so the view can hide an empty
        ' section.
        Me.HasNames = names.Any()
        Me.HasObjectReferences = objectReferences.Any()
        ' Sets the initial state; the handlers above only refresh it when a collection later
        ' reports a change.
        UpdateIsResolved()
    End Sub

    Public ReadOnly Property Header As ObjectImportHeaderViewModel
        Get
            Return _header
        End Get
    End Property

    Public ReadOnly Property Names As NameCollectionViewModel
        Get
            Return _names
        End Get
    End Property

    Public Property HasNames As Boolean

    Public ReadOnly Property ObjectReferences As ObjectReferenceCollectionViewModel
        Get
            Return _objReferences
        End Get
    End Property

    Public Property HasObjectReferences As Boolean

    ''' <summary>
    ''' Cached result of UpdateIsResolved, read by OpenCommandCanExecute.
    ''' </summary>
    Private IsResolved As Boolean

    Public Function GetNameRemappings() As IEnumerable(Of NameEntryRemapping)
        Return _names.GetRemappings()
    End Function

    Public Function GetObjectReferenceRemappings() As IEnumerable(Of ObjectReferenceEntryRemapping)
        Return _objReferences.GetRemappings()
    End Function

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        Return IsResolved AndAlso _header.IsValid
    End Function

    ''' <summary>
    ''' Unhooks the handlers before disposing each collection so no late PropertyChanged reaches
    ''' this dialog.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        If _header IsNot Nothing Then _header.Dispose()
        If _names IsNot Nothing Then
            RemoveHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
            _names.Dispose()
        End If

        If _objReferences IsNot Nothing Then
            RemoveHandler _objReferences.PropertyChanged, AddressOf OnObjRefPropertyChanged
            _objReferences.Dispose()
        End If

        MyBase.OnDispose()
    End Sub

    Private Sub UpdateIsResolved()
        ' A missing collection counts as resolved; e.g. names resolved but object references not
        ' gives False, and both resolved gives True.
        IsResolved = (_names Is Nothing OrElse _names.IsResolved) AndAlso (_objReferences Is Nothing OrElse _objReferences.IsResolved)
    End Sub

    Private Sub OnObjRefPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsResolved" Then UpdateIsResolved()
    End Sub

    Private Sub OnNamesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsResolved" Then UpdateIsResolved()
    End Sub
End Class
End Namespace
