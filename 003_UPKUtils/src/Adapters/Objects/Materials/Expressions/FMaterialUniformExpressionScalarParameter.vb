' Serializes a scalar parameter as a name index followed by a single-precision default value.
' ReadExpressionData resolves the name through the adapter factory and throws if it is invalid,
' before the float is read. WriteExpressionData emits the name index and then the float. The size
' is the name index's calculated size plus 4 bytes.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionScalarParameter
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _parameterName As INameAdapter
        Private _defaultValue As Single

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The 4 bytes are for the Single default value written after the name index.
            Return _parameterName.NameIndex.GetCalculatedLocalDataSize(profile) _
                + 4L
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ' Adds the parameter name after the base class's entries, so name collection includes
            ' it.
            ret.Add(_parameterName.NameIndex)

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim parameterName As New UNameIndex

            parameterName.Read(reader, profile)

            _parameterName = _adapterFactory.CreateNameAdapter(parameterName)

            ' An unresolved name aborts the read, with the raw index in the message, and the
            ' default value is never read.
            If Not _parameterName.GetIsValid Then
                Throw New InvalidOperationException($"{Me.GetType.Name}: invalid name index {parameterName.NameIndex}")
            End If

            _defaultValue = reader.ReadSingle
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _parameterName.NameIndex.Write(writer, profile)
            writer.WriteSingle(_defaultValue)
        End Sub
    End Class
End Namespace
