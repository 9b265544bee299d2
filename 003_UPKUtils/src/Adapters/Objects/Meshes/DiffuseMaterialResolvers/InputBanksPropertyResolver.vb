' Walks InputBanks to its first bank, then that bank's Inputs to the first input, then that
' input's Expression reference, and resolves it through MaterialResolver. Only the first item at
' each level is considered, and a gap at any step returns Nothing.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class InputBanksPropertyResolver
        Inherits ResolverBase

        Public Shared Function ResolveDiffuseTexture(
                 package As IPackageAdapter,
                 material As IObjectAdapter,
                 registry As MaterialRegistry
             ) As ResolvingResult
            Dim inputBanks = GetProperty(Of FObjectArrayPropertyAdapterBase(Of ObjectItem))(material.ObjectProperties, "InputBanks")

            If inputBanks IsNot Nothing Then
                Dim firstBank = inputBanks.Items.FirstOrDefault()

                If firstBank IsNot Nothing Then
                    Dim inputs = GetProperty(Of FObjectArrayPropertyAdapterBase(Of ObjectItem))(firstBank.Properties, "Inputs")
                    ' A missing Inputs array yields Nothing here, so the lookup falls through to
                    ' the final Nothing instead of dereferencing null.
                    Dim firstInput = If(inputs Is Nothing, Nothing, inputs.Items.FirstOrDefault())

                    If firstInput IsNot Nothing Then
                        Dim expression = GetProperty(Of FObjectReferencePropertyAdapter)(firstInput.Properties, "Expression")

                        If expression IsNot Nothing Then
                            Return MaterialResolver.ResolveDiffuseTexture(package, expression.Value, registry)
                        End If
                    End If
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
