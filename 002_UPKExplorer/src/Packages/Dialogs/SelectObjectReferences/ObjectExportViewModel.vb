' Wraps one package export as a read-only grid row. The constructor copies the class name and the
' text form of the object ID once, and keeps the export's position in the package list, which the
' selection dialog turns into a positive reference (position plus one, so position 4 becomes 5).
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.SelectObjectReferences
    Public Class ObjectExportViewModel
        Inherits ViewModelBase

        Private ReadOnly _Index As Integer
        Private ReadOnly _ClassName As String
        Private ReadOnly _Name As String
        Public Sub New(index As Integer, value As IObjectExportAdapter)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _Index = index
            _ClassName = value.ClassName
            _Name = value.ObjectId.ToString()
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property
        Public ReadOnly Property ClassName As String
            Get
                Return _ClassName
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
    End Class
End Namespace
