' Holds one object reference, which the factory wraps in an adapter when the data is read. That
' reference is the only data serialized, so the size, the write and both reference queries all go
' through the adapter's Value. Validation asks the adapter to confirm that the referenced object
' is a texture cube.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionEnviromentCubeTexture
        Inherits ExpressionBase

        ''' <summary>
        ''' Protected rather than private, so derived classes can also use the factory.
        ''' </summary>
        Protected ReadOnly _adapterFactory As IAdapterFactory

        Private _textureCube As IObjectReferenceAdapter

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            Return _textureCube.Value.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' A one-element array, because there are no nested expressions whose textures would
            ' need merging.
            Return {_textureCube.Value}
        End Function

        Public Overrides Sub ValidateTextureReference()
            _textureCube.ValidateIsTextureCube()
        End Sub

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.Add(_textureCube.Value)

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim textureCube As New UObjectReference

            textureCube.Read(reader, profile)

            ' The raw reference is read first and wrapped afterwards; WriteExpressionData later
            ' serializes the adapter's Value, not this local.
            _textureCube = _adapterFactory.CreateObjectReferenceAdapter(textureCube)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _textureCube.Value.Write(writer, profile)
        End Sub
    End Class
End Namespace
