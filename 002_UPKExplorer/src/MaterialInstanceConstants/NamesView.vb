' Converts a material instance constant's name adapters into display strings for binding, and
' catches any failure so the view can report it instead. All the work happens once in the
' constructor, and the properties only expose its result.
Imports System.Windows.Controls
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials

Namespace MaterialInstanceConstants
    Public Class NamesView
        Inherits UserControl

    End Class

    Public Class NamesViewModel
        Inherits Presentation.ViewModelBase

        Private ReadOnly _value As IMaterialInstanceConstantAdapter

        Public Sub New(value As IMaterialInstanceConstantAdapter)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _value = value

            Try
                ' ToArray takes a one-time snapshot, so later reads never call the adapter again;
                ' if the call throws, Names stays Nothing and ErrorMessage holds the exception
                ' text.
                _Names = value.GetNameAdapters.Select(Function(x) x.ToString).ToArray
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try
        End Sub

        Public ReadOnly Property Names As IEnumerable(Of String)
        Public ReadOnly Property ErrorMessage As String

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property
    End Class
End Namespace
