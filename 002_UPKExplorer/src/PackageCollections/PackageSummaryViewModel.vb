' Wraps one package in a light summary that builds the detailed view model only when asked and
' passes on that detail's state. The constructor fixes the expected patch file as the package's
' patch file name inside the game patch directory and records whether that file exists. GetDetail
' creates the detail once, hands it that file and subscribes to its PropertyChanged. ClearDetail
' or disposal unsubscribes and disposes it, so a later GetDetail builds a new one. While a detail
' exists, IsDirty and CanLoadPatch read from it; otherwise IsDirty is False and CanLoadPatch uses
' the check taken at construction.
Imports System.ComponentModel
Imports System.IO
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace PackageCollections

    Public Class PackageSummaryViewModel : Inherits ViewModelBase

        ''' <summary>
        ''' Source
        ''' </summary>
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _gamePatchDirectory As DirectoryInfo

        ''' <summary>
        ''' Detail
        ''' </summary>
        Private _detail As Packages.MainViewModel
        Private _exportFile As FileInfo
        Private _canLoadPatch As Boolean

        Public Sub New(package As IPackageAdapter, gamePatchDirectory As DirectoryInfo)
            _package = package
            _gamePatchDirectory = gamePatchDirectory
            _exportFile = New FileInfo(Path.Combine(gamePatchDirectory.FullName, package.PackagePatchFileName))
            ' This is checked only once, so it is not updated if the file appears or disappears
            ' later, until a detail takes over.
            _canLoadPatch = _exportFile.Exists
        End Sub

#Region "Properties"
        Public ReadOnly Property RelativePathFileName As String
            Get
                Return _package.RelativePathFileName
            End Get
        End Property

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return _detail IsNot Nothing AndAlso _detail.IsDirty
            End Get
        End Property

        Public ReadOnly Property CanLoadPatch As Boolean
            Get
                Return If(_detail Is Nothing, _canLoadPatch, _detail.CanLoadPatch)
            End Get
        End Property


#End Region

        Public Function GetDetail(isSinglePackage As Boolean, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, dialogDisplayer As IDialogDisplayer) As Packages.MainViewModel
            If _detail Is Nothing Then
                ' Once a detail exists, the arguments of later calls are ignored and only the
                ' first call's values shape it.
                _detail = New Packages.MainViewModel(_package, isSinglePackage, gameComponent, externalStorageResolver, _exportFile, dialogDisplayer, Nothing)
                AddHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
            End If
            Return _detail
        End Function

        ''' <summary>
        ''' Does nothing until GetDetail has created a detail.
        ''' </summary>
        Public Sub ExportGamePatch()
            If _detail IsNot Nothing Then
                _detail.ExportGamePatch(_gamePatchDirectory)
            End If
        End Sub

        Public Sub ClearDetail()
            If _detail IsNot Nothing Then
                ' Unsubscribing before Dispose stops the disposed detail from raising
                ' notifications through this summary.
                RemoveHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
                _detail.Dispose()
                _detail = Nothing
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            ClearDetail()

            MyBase.OnDispose()
        End Sub

        Private Sub OnDetailPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            ' Raises again only the two properties this summary mirrors, so bindings on the
            ' summary update when the detail changes.
            If e.PropertyName = "IsDirty" Then
                OnPropertyChanged("IsDirty")
            ElseIf e.PropertyName = "CanLoadPatch" Then
                OnPropertyChanged("CanLoadPatch")
            End If
        End Sub

    End Class
End Namespace
