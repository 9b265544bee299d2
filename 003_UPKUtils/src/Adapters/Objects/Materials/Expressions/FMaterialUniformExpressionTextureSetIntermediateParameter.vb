' Serializes three fields in a fixed order: a validated parameter name index, a texture-set
' reference and a four-byte unsigned value. It repeats the texture-set intermediate layout with a
' leading name rather than inheriting it. Each accessor sees only the fields from the last read.
' The name is reported through GetNameIndices, while the texture set goes through both the texture
' and the object reference lists. Size, read and write must list the same three fields in the same
' order.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionTextureSetIntermediateParameter
        Inherits ExpressionBase

        Protected ReadOnly _adapterFactory As IAdapterFactory
        Private _parameterName As INameAdapter
        Private _textureSet As IObjectReferenceAdapter
        Private _value As UInt32

        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            Return New UObjectReference() {_textureSet.Value}
        End Function

        Public Overrides Sub ValidateTextureReference()
            _textureSet.ValidateIsTextureSet()
        End Sub

        ''' <summary>
        ''' The parameter name joins the base's name indices; it is not an object reference, so
        ''' GetObjectReferences leaves it out.
        ''' </summary>
        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result As New List(Of UNameIndex)
            result.AddRange(MyBase.GetNameIndices(profile))
            result.Add(_parameterName.NameIndex)
            Return result
        End Function

        Protected Overrides Function GetCalculatedExpressionDataSize(ByVal profile As IPackageProfile) As Int64
            Dim size As Int64
            ' For example, a 4-byte name index plus a 12-byte reference plus 4 gives 20 bytes.
            size = _parameterName.NameIndex.GetCalculatedLocalDataSize(profile)
            size += _textureSet.Value.GetCalculatedLocalDataSize(profile)
            size += 4 ' UInt32 Value
            Return size
        End Function

        Public Overrides Function GetObjectReferences(ByVal profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result As New List(Of UObjectReference)
            result.AddRange(MyBase.GetObjectReferences(profile))
            result.Add(_textureSet.Value)
            Return result
        End Function

        Protected Overrides Sub ReadExpressionData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Dim tmpParameterName As New UNameIndex
            tmpParameterName.Read(reader, profile)
            _parameterName = _adapterFactory.CreateNameAdapter(tmpParameterName)
            ' The name is checked before anything else is read, so a bad index fails before the
            ' texture set is consumed.
            If Not _parameterName.GetIsValid() Then
                Throw New InvalidOperationException($"{Me.GetType().Name}: invalid name index {tmpParameterName.NameIndex}")
            End If

            Dim tmpTextureSet As New UObjectReference
            tmpTextureSet.Read(reader, profile)
            _textureSet = _adapterFactory.CreateObjectReferenceAdapter(tmpTextureSet)

            ' The trailing value is read last, matching the final WriteUInt32 in
            ' WriteExpressionData.
            _value = reader.ReadUInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExpressionData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _parameterName.NameIndex.Write(writer, profile)
            _textureSet.Value.Write(writer, profile)
            writer.WriteUInt32(_value)
        End Sub
    End Class
End Namespace
