Namespace Meshes
    ''' <summary>
    ''' A mesh's geometry with its material references.
    ''' </summary>
    Public Interface IMeshData

#Region "Properties"
        Property IndexedMaterials As IEnumerable(Of Adapters.IObjectReferenceAdapter)
        Property GeometryData As IExtendedGeometryData
#End Region

    End Interface
End Namespace
