' Abstract base for expressions that store one object reference followed by a single byte.
' ReadExpressionData wraps the reference in an adapter from the factory and then reads the byte.
' Writing, sizing, validation and both reference queries all go through the adapter's Value.
' Derived classes only need to call the constructor.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public MustInherit Class FMaterialUniformExpressionReflectionCubeMapBase
        Inherits ExpressionBase

        Protected ReadOnly _adapterFactory As IAdapterFactory

        Private _textureCube As IObjectReferenceAdapter
        ''' <summary>
        ''' A raw byte kept and written back as read; nothing here interprets it.
        ''' </summary>
        Private _value As Byte

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Public Overrides Sub ValidateTextureReference()
            ' Delegates to the adapter's check that the referenced object is a texture cube.
            _textureCube.ValidateIsTextureCube()
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The reference's calculated size plus 1 byte for _value.
            Return _textureCube.Value.GetCalculatedLocalDataSize(profile) _
                + 1L
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' A one-element array, because there are no nested expressions to merge.
            Return {_textureCube.Value}
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.Add(_textureCube.Value)

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim textureCube As New UObjectReference

            textureCube.Read(reader, profile)

            ' Wrapped before the byte is read, since the byte follows the reference in the stream.
            _textureCube = _adapterFactory.CreateObjectReferenceAdapter(textureCube)
            _value = reader.ReadByte
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _textureCube.Value.Write(writer, profile)
            writer.WriteByte(_value)
        End Sub
    End Class
End Namespace
