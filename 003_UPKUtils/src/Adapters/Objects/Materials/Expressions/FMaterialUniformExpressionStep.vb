' Adds no fields; all data handling comes from ExpressionTwoRefBase, and this class only provides
' a distinct type.
Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionStep
        Inherits ExpressionTwoRefBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub
    End Class

End Namespace
