' Serializes a texture-set reference followed by a four-byte unsigned value. Unlike the texture
' expression, the reference comes first here and there is no extra-block hook. Validation requires
' the reference to be a texture set. Both fields are assigned only when the expression is read.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionTextureSetIntermediate
        Inherits ExpressionBase

        Protected ReadOnly _adapterFactory As IAdapterFactory
        Private _textureSet As IObjectReferenceAdapter
        ''' <summary>
        ''' Kept exactly as read and written back unchanged; nothing else in this class interprets
        ''' it.
        ''' </summary>
        Private _value As UInt32

        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(ByVal profile As IPackageProfile) As Int64
            ' For example, a reference of 8 local bytes gives 8 + 4 = 12 bytes of expression data.
            Return _textureSet.Value.GetCalculatedLocalDataSize(profile) + 4L ' UInt32 Value
        End Function

        Public Overrides Sub ValidateTextureReference()
            _textureSet.ValidateIsTextureSet()
        End Sub

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            Return New UObjectReference() {_textureSet.Value}
        End Function

        Public Overrides Function GetObjectReferences(ByVal profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result As New List(Of UObjectReference)
            result.AddRange(MyBase.GetObjectReferences(profile))
            result.Add(_textureSet.Value)
            Return result
        End Function

        Protected Overrides Sub ReadExpressionData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Dim tmpTextureSet As New UObjectReference
            tmpTextureSet.Read(reader, profile)
            ' The raw reference is wrapped by the factory so validation and Value work through the
            ' adapter.
            _textureSet = _adapterFactory.CreateObjectReferenceAdapter(tmpTextureSet)

            ' Read after the reference; WriteExpressionData keeps the same order, reference then
            ' value.
            _value = reader.ReadUInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExpressionData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _textureSet.Value.Write(writer, profile)
            writer.WriteUInt32(_value)
        End Sub
    End Class
End Namespace
