' Adds nothing to FMaterialUniformExpressionTexture, so its layout and behaviour are entirely the
' base class's.
Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionFlipBookTextureParameter
        Inherits FMaterialUniformExpressionTexture

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub
    End Class
End Namespace
