' The time expression has no payload of its own; it supplies ExpressionEmptyBase an extra byte
' count taken from the package profile's material settings.
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionTime
        Inherits ExpressionEmptyBase

        Public Sub New(ByVal name As INameAdapter)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' The count depends on the profile, so the same expression may occupy different sizes in
        ''' different packages.
        ''' </summary>
        Protected Overrides Function GetExtraByteCount(ByVal profile As IPackageProfile) As Integer
            Return profile.Material.LegacyMaterialExpressionTimeExtraByteCount
        End Function
    End Class
End Namespace
