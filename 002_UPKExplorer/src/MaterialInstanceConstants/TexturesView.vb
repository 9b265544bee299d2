' Lists a material instance constant's unique texture references as strings for binding, and traps
' any failure as an error message. The constructor does the work once, and the properties only
' expose its result.
Imports System.Windows.Controls
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials

Namespace MaterialInstanceConstants
    Public Class TexturesView
        Inherits UserControl

    End Class

    Public Class TexturesViewModel
        Inherits Presentation.ViewModelBase

        Private ReadOnly _value As IMaterialInstanceConstantAdapter

        Public Sub New(value As IMaterialInstanceConstantAdapter)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _value = value

            Try
                ' The array is a snapshot taken once; if the call throws, Textures stays Nothing
                ' and HasError reports the failure through ErrorMessage.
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
