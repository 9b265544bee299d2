Imports EVBENIA.Presentation

Imports System.Runtime.CompilerServices
Imports System.Windows.Media.Imaging
Namespace Images
Public MustInherit Class MainViewModelBase
    Inherits ViewModelBase

    Private _image As BitmapImage
    Private _isLoaded As Boolean
    Private _isSupported As Boolean
    Private _hasError As Boolean
    Private _errorMessage As String
    Private _isEmpty As Boolean

    '''<summary> The image to display. </summary>
    Public Property Image As BitmapImage
        Get
            Return _image
        End Get
        Set(ByVal value As BitmapImage)
            ' Compared by reference, so assigning the same bitmap raises no notification.
            If Not Object.ReferenceEquals(_image, value) Then
                _image = value
                OnPropertyChanged("Image")
            End If
        End Set
    End Property

    '''<summary> Retrieve the image to display. </summary>
    Protected MustOverride Function GetImage() As BitmapImage

    '''<summary> Should the image be streched to fill the viewport? </summary>
    Private Shared _stretchToFit As Boolean = True

    '''<summary> Should the image be anti-aliased? </summary>
    Private Shared _antialiasing As Boolean = True

    Private Shared _syncLock As New Object

    '''<summary> Is the image format supported? </summary>
    Public Property IsSupported As Boolean
        Get
            Return _isSupported
        End Get
        Set(ByVal value As Boolean)
            If value = _isSupported Then Return
            _isSupported = value
            OnPropertyChanged("IsSupported")
        End Set
    End Property

    '''<summary> Is an error currently displayed? </summary>
    Public Property HasError As Boolean
        Get
            Return _hasError
        End Get
        Private Set(ByVal value As Boolean)
            If value = _hasError Then Return
            _hasError = value
            OnPropertyChanged("HasError")
        End Set
    End Property

    '''<summary> The error message to display. </summary>
    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            If value = _errorMessage Then Return
            _errorMessage = value
            ' HasError changes before ErrorMessage is announced, and an empty string counts as no
            ' error.
            HasError = Not String.IsNullOrEmpty(value)
            OnPropertyChanged("ErrorMessage")
        End Set
    End Property

    '''<summary> Should an empty message be displayed? </summary>
    Public Property IsEmpty As Boolean
        Get
            Return _isEmpty
        End Get
        Set(ByVal value As Boolean)
            If value = _isEmpty Then Return
            _isEmpty = value
            OnPropertyChanged("IsEmpty")
        End Set
    End Property

    '''<summary> Should the image be streched to fill the viewport? </summary>
    Public Property StretchToFit As Boolean
        Get
            Return _stretchToFit
        End Get
        Set(ByVal value As Boolean)
            ' The value is shared by all instances, but only this instance raises the change
            ' notification.
            If _stretchToFit <> value Then
                _stretchToFit = value
                OnPropertyChanged("StretchToFit")
            End If
        End Set
    End Property

    '''<summary>Should the image be anti-aliased?</summary>
    Public Property Antialiasing As Boolean
        Get
            Return _antialiasing
        End Get
        Set(ByVal value As Boolean)
            ' Shared like StretchToFit, so other instances are not notified.
            If _antialiasing <> value Then
                _antialiasing = value
                OnPropertyChanged("Antialiasing")
            End If
        End Set
    End Property

    '''<summary> Load the image and handle any exceptions. </summary>
    Public Sub LoadImage()
        ' Marked loaded even when unsupported or failed, so later calls do nothing until Reload.
        ' An unsupported image is never fetched.
        If Not _isLoaded Then
            If IsSupported Then
                ' The lock is shared by every instance, so image loads across all views run one at
                ' a time.
                SyncLock _syncLock
                    Try
                        Me.Image = Me.GetImage
                        ' Clearing the message also clears HasError. On failure, Image keeps its
                        ' previous value.
                        Me.ErrorMessage = Nothing
                    Catch ex As Exception
                        Me.ErrorMessage = ex.Message
                    End Try
                End SyncLock
            End If
            _isLoaded = True
        End If
    End Sub

    '''<summary> Reload the image and handle any exceptions. </summary>
    Protected Sub Reload()
        ' Clearing the flag makes LoadImage fetch again instead of returning early.
        _isLoaded = False
        LoadImage()
    End Sub

    Protected Overrides Sub OnDispose()

        ' Cleared through the field, so no Image change is raised during disposal.
        _image = Nothing

        MyBase.OnDispose()
    End Sub

End Class
End Namespace
