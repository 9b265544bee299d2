' Carries no data of its own; everything comes from ExpressionEmptyBase, and only its type
' differs.
Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionFractionOfEffectEnabled
        Inherits ExpressionEmptyBase

        Public Sub New(name As INameAdapter)
            MyBase.New(name)
        End Sub
    End Class

End Namespace
