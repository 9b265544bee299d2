' Describes one texture filter: a predicate over IFilteredTexture, a label, a check state and a
' severity flag taken from FilterType. The constructor counts once how many textures the predicate
' matches. UpdateFilteredCount recounts against whatever subset the caller passes and publishes
' the result through FilteredTextureCount. IsFiltered combines the predicate with the check state,
' so an unchecked filter matches nothing.
Imports UPK.Explorer.Textures
Imports EVBENIA.Presentation

Namespace TextureCollections
Public Class FilterViewModel
    Inherits ViewModelBase


    Private ReadOnly _name As String
    Private ReadOnly _isSupported As Boolean
    Private ReadOnly _isWarnings As Boolean
    Private ReadOnly _isErrors As Boolean
    Private ReadOnly _filter As Func(Of IFilteredTexture, Boolean)
    Private _isChecked As Boolean
    Private _textureCount As Integer
    Private _maxDigitCount As Integer
    Private _filteredTextureCount As Integer

    Public Sub New(name As String, textures As IEnumerable(Of IFilteredTexture), filter As Func(Of IFilteredTexture, Boolean), isDefaultChecked As Boolean, Optional filterType As FilterType = FilterType.Default)

        If textures Is Nothing Then
            Throw New ArgumentNullException("textures")
        End If

        If filter Is Nothing Then
            Throw New ArgumentNullException("filter")
        End If

        _name = name
        _filter = filter
        _isChecked = isDefaultChecked
        ' Any FilterType other than NotSupported leaves IsSupported True; IsWarnings and IsErrors
        ' are each set for exactly one type, so they are never both True.
        _isSupported = Not (filterType = FilterType.NotSupported)
        _isWarnings = (filterType = FilterType.Warnings)
        _isErrors = (filterType = FilterType.Errors)

        ' The predicate runs over the full sequence only here, so TextureCount stays fixed
        ' afterwards even if the source changes.
        _textureCount = textures.Where(filter).Count()
        ' This is the number of digits in the total; for example, 1234 gives 4 and 0 gives 1.
        _maxDigitCount = _textureCount.ToString().Length
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public Property FilteredTextureCount() As Integer
        Get
            Return _filteredTextureCount
        End Get
        Private Set(ByVal value As Integer)
            If Not value = _filteredTextureCount Then
                _filteredTextureCount = value
                ' The event is raised only on a real change, so repeated recounts with the same
                ' result cause no notification.
                OnPropertyChanged(NameOf(FilteredTextureCount))
            End If
        End Set
    End Property

    Public ReadOnly Property TextureCount() As Integer
        Get
            Return _textureCount
        End Get
    End Property

    Public ReadOnly Property IsSupported() As Boolean
        Get
            Return _isSupported
        End Get
    End Property

    Public ReadOnly Property IsWarnings() As Boolean
        Get
            Return _isWarnings
        End Get
    End Property

    Public ReadOnly Property IsErrors() As Boolean
        Get
            Return _isErrors
        End Get
    End Property

    Public ReadOnly Property MaxDigitCount() As Integer
        Get
            Return _maxDigitCount
        End Get
    End Property

    Public Property IsChecked() As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            If Not _isChecked = value Then
                _isChecked = value
                OnPropertyChanged(NameOf(IsChecked))
            End If
        End Set
    End Property

    Public Sub UpdateFilteredCount(filteredTextures As IEnumerable(Of IFilteredTexture))
        ' IsFiltered would return False for every texture when unchecked, so this branch gives the
        ' same 0 without enumerating the sequence.
        If IsChecked Then
            FilteredTextureCount = filteredTextures.Where(AddressOf IsFiltered).Count()
        Else
            FilteredTextureCount = 0
        End If
    End Sub

    Public Function IsFiltered(vm As IFilteredTexture) As Boolean
        Return _isChecked AndAlso _filter.Invoke(vm)
    End Function

End Class
End Namespace
