' Creates the adapter for a material instance constant export, handing the package, descriptor and
' export to the base adapter with the MaterialInstanceConstant type constant.
Namespace Adapters.Objects

    Public Class MaterialInstanceConstantAdapter
        Inherits ObjectAdapter
        Implements IMaterialInstanceConstantAdapter

#Region "Constructors"

        Public Sub New(package As IPackageAdapter, objectDescriptor As ObjectDescriptors.IObjectDescriptor, value As IObjectExportAdapter)
            MyBase.New(package, objectDescriptor, value, UConstants.MaterialInstanceConstant)
        End Sub

#End Region

    End Class
End Namespace
