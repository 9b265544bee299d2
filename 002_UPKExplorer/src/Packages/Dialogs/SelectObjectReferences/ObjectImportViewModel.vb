' Wraps one package import as a read-only grid row. The constructor rejects a null adapter, then
' stores the text forms of its package name, type name and object name, so later filtering works
' on plain strings. Index is the import's position in the package list, which the selection dialog
' encodes as the negative reference -(Index + 1); position 2 becomes -3.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.SelectObjectReferences
    Public Class ObjectImportViewModel
        Inherits ViewModelBase

        Private ReadOnly _Index As Integer
        Private ReadOnly _PackageName As String
        Private ReadOnly _TypeName As String
        Private ReadOnly _Name As String
        Public Sub New(index As Integer, value As IObjectImportAdapter)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _Index = index
            _PackageName = value.PackageName.ToString()
            _TypeName = value.TypeName.ToString()
            _Name = value.Name.ToString()
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property
        Public ReadOnly Property PackageName As String
            Get
                Return _PackageName
            End Get
        End Property
        Public ReadOnly Property TypeName As String
            Get
                Return _TypeName
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
    End Class
End Namespace
