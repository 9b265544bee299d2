Namespace Meshes
    Public Interface IGeometryData

#Region "Methods"
        ''' <summary>
        ''' IExtendedGeometryData adds an overload that takes IExtendedGeometryData.
        ''' </summary>
        Sub MergeGeometry(value As IGeometryData)
#End Region

    End Interface
End Namespace
