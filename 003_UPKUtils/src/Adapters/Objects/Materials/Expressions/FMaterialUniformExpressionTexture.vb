' Serializes a uniform expression whose payload is an optional extra block followed by one object
' reference that must point at a texture. Subclasses change only the extra block, through
' GetExtraDataSize, ReadExtraData and WriteExtraData. The base versions of these add nothing.
' Reading and writing both put the extra block first, and the size sums both parts. _texture is
' assigned only in ReadExpressionData, so reading must happen before any size, reference,
' validation or write call.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionTexture
        Inherits ExpressionBase

        ''' <summary>
        ''' Protected so subclasses can wrap their own raw values through the same factory inside
        ''' ReadExtraData.
        ''' </summary>
        Protected ReadOnly _adapterFactory As IAdapterFactory
        Private _texture As IObjectReferenceAdapter

        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(ByVal profile As IPackageProfile) As Int64
            ' The extra size must count exactly the bytes WriteExtraData emits, or the computed
            ' size stops matching the written stream.
            Return _texture.Value.GetCalculatedLocalDataSize(profile) + GetExtraDataSize(profile)
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            Return New UObjectReference() {_texture.Value}
        End Function

        Public Overrides Sub ValidateTextureReference()
            _texture.ValidateIsTexture()
        End Sub

        Public Overrides Function GetObjectReferences(ByVal profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result As New List(Of UObjectReference)
            result.AddRange(MyBase.GetObjectReferences(profile))
            result.Add(_texture.Value)
            Return result
        End Function

        Protected Overrides Sub ReadExpressionData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ' The extra block is read before the texture so the field order matches
            ' WriteExpressionData.
            ReadExtraData(reader, profile)

            Dim tmpTexture As New UObjectReference
            tmpTexture.Read(reader, profile)
            _texture = _adapterFactory.CreateObjectReferenceAdapter(tmpTexture)
        End Sub

        ''' <summary>
        ''' The base has no extra data, so a plain texture expression's size is just the reference's
        ''' size.
        ''' </summary>
        Protected Overridable Function GetExtraDataSize(ByVal profile As IPackageProfile) As Int64
            Return 0
        End Function

        Protected Overridable Sub ReadExtraData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ' EMPTY
        End Sub

        Protected Overrides Sub WriteExpressionData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            WriteExtraData(writer, profile)
            _texture.Value.Write(writer, profile)
        End Sub

        Protected Overridable Sub WriteExtraData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            ' EMPTY
        End Sub
    End Class
End Namespace
