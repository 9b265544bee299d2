' Shows a material's unique texture references as strings, and catches read failures into an error
' message for the view. All loading happens once in the constructor.
Imports System.Windows.Controls
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials

Namespace Materials
    Public Class TexturesView
        Inherits UserControl

    End Class

    Public Class TexturesViewModel
        Inherits Presentation.ViewModelBase

        Private ReadOnly _value As IMaterialAdapter

        ''' <summary>
        ''' Throws on a null adapter, then snapshots each texture's text into an array; if reading
        ''' throws, Textures stays Nothing and HasError reads ErrorMessage.
        ''' </summary>
        Public Sub New(value As IMaterialAdapter)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _value = value

            Try
                _Textures = value.GetUniqueTextureReferences.Select(Function(x) x.ToString).ToArray
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try
        End Sub

        Public ReadOnly Property Textures As IEnumerable(Of String)
        Public ReadOnly Property ErrorMessage As String

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property
    End Class
End Namespace
