' A payload-free expression that relies entirely on ExpressionEmptyBase for its serialized form.
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionWoundTexture
        Inherits ExpressionEmptyBase

        Public Sub New(ByVal name As INameAdapter)
            MyBase.New(name)
        End Sub
    End Class
End Namespace
