Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    ''' <summary>
    ''' Reads the class name that starts every uniform expression and creates the matching
    ''' expression. The name index is consumed here; the caller then calls Read for the payload.
    ''' </summary>
    Public Class ExpressionFactory
        ''' <summary>
        ''' Called once per expression, and again from ReadExpressionData of the single- and
        ''' two-child bases for each child, so a nested expression tree is built depth first, with
        ''' each node's name read just before its payload. The reader ends just past the name index
        ''' and none of the payload is read here, so the returned object is not usable until its
        ''' Read has run.
        ''' </summary>
        Public Shared Function GetExpression(reader As IUBinaryReader, profile As IPackageProfile, adapterFactory As IAdapterFactory) As ExpressionBase
            Dim nameIndex As New UNameIndex()
            ' Reading with the profile leaves the index layout to UNameIndex; this method only
            ' knows where it starts.
            nameIndex.Read(reader, profile)
            ' The adapter factory turns the raw index into a name object that can be checked for
            ' validity and compared as text.
            Dim name As INameAdapter = adapterFactory.CreateNameAdapter(nameIndex)

            ' Without a valid name no class can be chosen, so the read stops here, with the raw
            ' index number in the message, before any expression object exists.
            If Not name.GetIsValid() Then
                ' NameOf keeps the class name in the message in step with any rename.
                Throw New InvalidOperationException($"{NameOf(ExpressionFactory)}: invalid name index {nameIndex.NameIndex}")
            End If

            ' Each case compares the whole name text with NameOf of a class, so a match depends on
            ' the class names staying identical to the names stored in packages, and renaming a
            ' class here changes what it matches. Whole-name matching also keeps shared prefixes
            ' apart: the name FMaterialUniformExpressionFoldedMathDot reaches only its own case,
            ' not FoldedMath's, and the order of the cases does not change which class is built.
            Select Case name.ToString()
                ' Every constructor gets the already-read name, so the created object holds the
                ' name that was consumed from the stream.
                Case NameOf(FMaterialUniformExpressionColorSelectionParameter)
                    Return New FMaterialUniformExpressionColorSelectionParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionComponentMask)
                    Return New FMaterialUniformExpressionComponentMask(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionConstant)
                    Return New FMaterialUniformExpressionConstant(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionEnviromentCubeTexture)
                    Return New FMaterialUniformExpressionEnviromentCubeTexture(name, adapterFactory)
                ' FlipBookTextureParameter and FlipbookParameter also differ in the case of the b
                ' in book; each case uses its own class's spelling.
                Case NameOf(FMaterialUniformExpressionFlipBookTextureParameter)
                    Return New FMaterialUniformExpressionFlipBookTextureParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFlipbookParameter)
                    Return New FMaterialUniformExpressionFlipbookParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFloor)
                    Return New FMaterialUniformExpressionFloor(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFmod)
                    Return New FMaterialUniformExpressionFmod(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFoldedMath)
                    Return New FMaterialUniformExpressionFoldedMath(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFoldedMathDot)
                    Return New FMaterialUniformExpressionFoldedMathDot(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFoldedMathInvert)
                    Return New FMaterialUniformExpressionFoldedMathInvert(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionFrac)
                    Return New FMaterialUniformExpressionFrac(name, adapterFactory)
                ' A name-only case: this class, like GlobalLightmapScaleDiffuse, LightIntensity,
                ' RealTime, Time, WoundTexture and Zero, is built without the adapter factory.
                Case NameOf(FMaterialUniformExpressionFractionOfEffectEnabled)
                    Return New FMaterialUniformExpressionFractionOfEffectEnabled(name)
                Case NameOf(FMaterialUniformExpressionGameVector)
                    Return New FMaterialUniformExpressionGameVector(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionGlobalLightmapScaleDiffuse)
                    Return New FMaterialUniformExpressionGlobalLightmapScaleDiffuse(name)
                Case NameOf(FMaterialUniformExpressionLightIntensity)
                    Return New FMaterialUniformExpressionLightIntensity(name)
                Case NameOf(FMaterialUniformExpressionMax)
                    Return New FMaterialUniformExpressionMax(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionMin)
                    Return New FMaterialUniformExpressionMin(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionPackScalarToVector)
                    Return New FMaterialUniformExpressionPackScalarToVector(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionPeriodic)
                    Return New FMaterialUniformExpressionPeriodic(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionRealTime)
                    Return New FMaterialUniformExpressionRealTime(name)
                Case NameOf(FMaterialUniformExpressionReflectionCubeMap)
                    Return New FMaterialUniformExpressionReflectionCubeMap(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionReflectionCubeMapIntensityScale)
                    Return New FMaterialUniformExpressionReflectionCubeMapIntensityScale(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionReflectionCubeMapLocation)
                    Return New FMaterialUniformExpressionReflectionCubeMapLocation(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionReflectionCubeMapMipLevelCount)
                    Return New FMaterialUniformExpressionReflectionCubeMapMipLevelCount(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionReflectionCubeMapRadius)
                    Return New FMaterialUniformExpressionReflectionCubeMapRadius(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionScalarParameter)
                    Return New FMaterialUniformExpressionScalarParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionSine)
                    Return New FMaterialUniformExpressionSine(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionSmoothstep)
                    Return New FMaterialUniformExpressionSmoothstep(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionSquareRoot)
                    Return New FMaterialUniformExpressionSquareRoot(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionStep)
                    Return New FMaterialUniformExpressionStep(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionTexture)
                    Return New FMaterialUniformExpressionTexture(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionTextureParameter)
                    Return New FMaterialUniformExpressionTextureParameter(name, adapterFactory)
                ' TextureSetIntermediate and TextureSetIntermediateParameter share a prefix but
                ' are separate cases; a stored name selects only the one it equals in full.
                Case NameOf(FMaterialUniformExpressionTextureSetIntermediate)
                    Return New FMaterialUniformExpressionTextureSetIntermediate(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionTextureSetIntermediateParameter)
                    Return New FMaterialUniformExpressionTextureSetIntermediateParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionTime)
                    Return New FMaterialUniformExpressionTime(name)
                Case NameOf(FMaterialUniformExpressionVectorParameter)
                    Return New FMaterialUniformExpressionVectorParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionWoundMaskParameter)
                    Return New FMaterialUniformExpressionWoundMaskParameter(name, adapterFactory)
                Case NameOf(FMaterialUniformExpressionWoundTexture)
                    Return New FMaterialUniformExpressionWoundTexture(name)
                Case NameOf(FMaterialUniformExpressionZero)
                    Return New FMaterialUniformExpressionZero(name)
                Case Else
                    ' Nothing of an unknown expression's payload can be sized, so the read cannot
                    ' go on past it.
                    Throw New NotSupportedException($"{NameOf(ExpressionFactory)}: unsupported material uniform expression '{name}'")
            End Select
        End Function
    End Class
End Namespace
