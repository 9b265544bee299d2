' Holds the outcome of loading one mipmap's image: either its bytes or an error message, set once
' by the chosen constructor and never changed. Data is Nothing when an error was given, and
' HasLoadingError is True only in that case.
Namespace Adapters.Objects.Textures
    Public Class MipmapImageData
        Implements IMipmapImageData

        Private ReadOnly _data As Byte()
        Private ReadOnly _loadingError As String
        Private ReadOnly _hasLoadingError As Boolean

        Public Sub New(data() As Byte)
            If data Is Nothing Then
                Throw New ArgumentNullException(NameOf(data))
            End If

            _data = data

        End Sub

        Public Sub New(loadingError As String)
            ' An empty message is rejected as well as Nothing, so an error result always carries
            ' text.
            If String.IsNullOrEmpty(loadingError) Then
                Throw New ArgumentNullException(NameOf(loadingError))
            End If

            _loadingError = loadingError
            _hasLoadingError = True
        End Sub

        Public ReadOnly Property Data As Byte() Implements IMipmapImageData.Data
            Get
                Return _data
            End Get
        End Property

        Public ReadOnly Property LoadingErrorMessage As String Implements IMipmapImageData.LoadingErrorMessage
            Get
                Return _loadingError
            End Get
        End Property

        Public ReadOnly Property HasLoadingError As Boolean Implements IMipmapImageData.HasLoadingError
            Get
                Return _hasLoadingError
            End Get
        End Property
    End Class
End Namespace
