Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace MeshCollections
    ''' <summary>
    ''' One row per mesh id. A mesh found in several packages gives a single row, whose value is the
    ''' mesh of the first package and whose packages are all the packages holding that id.
    ''' </summary>
    Public Class MeshSummaryViewModel
        Inherits ViewModelBase

        Public Sub New(value As IMeshAdapter, packages As IEnumerable(Of IPackageAdapter))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

            Me.Value = value
            Me.Packages = packages
            Id = value.Id
            Name = value.ObjectId.ObjectName
            ClassName = value.ExportObject.ClassName
            ' A new id for each row, handed on to the mesh detail.
            UniqueId = Guid.NewGuid()
        End Sub

        Public ReadOnly Property UniqueId As Guid
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property ClassName As String
        Public ReadOnly Property Value As IMeshAdapter
        Public ReadOnly Property Packages As IEnumerable(Of IPackageAdapter)

        Public ReadOnly Property PackageCount As Integer
            Get
                Return Packages.Count()
            End Get
        End Property
    End Class
End Namespace
