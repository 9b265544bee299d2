' Presents a material's object reference map as a list of strings, with load failures caught and
' shown as an error message. The constructor reads the map once, and the properties only expose
' that result.
Imports System.Windows.Controls
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials

Namespace Materials
    Public Class ObjectReferencesView
        Inherits UserControl

    End Class

    Public Class ObjectReferencesViewModel
        Inherits Presentation.ViewModelBase

        Private ReadOnly _value As IMaterialAdapter

        Public Sub New(value As IMaterialAdapter)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _value = value

            Try
                ' Each map entry's ToString text is copied into an array; an exception leaves
                ' ObjectReferences as Nothing and sets ErrorMessage instead.
                _ObjectReferences = value.GetObjectReferenceMap.Select(Function(x) x.ToString).ToArray
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try
        End Sub

        Public ReadOnly Property ObjectReferences As IEnumerable(Of String)
        Public ReadOnly Property ErrorMessage As String

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property
    End Class
End Namespace
