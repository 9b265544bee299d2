' Reads and writes the data of a color selection parameter expression: a parameter name index, a
' 32-bit integer kept as read, and an array of linear colors. ReadExpressionData resolves the name
' through the adapter factory and throws if it is invalid. WriteExpressionData emits the same
' three fields in the same order. The size calculation adds up the same three parts, so it has to
' stay in step with the write.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionColorSelectionParameter
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _parameterName As INameAdapter
        ''' <summary>
        ''' Read from the stream and written back unchanged; no other member uses it.
        ''' </summary>
        Private _unkInt32 As Int32
        Private _values As TArray(Of FLinearColor)

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The name index's own size, plus 4 bytes for _unkInt32, plus the array's calculated
            ' size, which includes its contents.
            Return _parameterName.NameIndex.GetCalculatedLocalDataSize(profile) _
                + 4L _
                + _values.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ' Adds the parameter name to the base class's list, so callers that collect name
            ' indices see it.
            ret.Add(_parameterName.NameIndex)

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim parameterName As New UNameIndex

            parameterName.Read(reader, profile)

            _parameterName = _adapterFactory.CreateNameAdapter(parameterName)

            ' A name that does not resolve stops the read here, before the integer and the color
            ' array are consumed.
            If Not _parameterName.GetIsValid Then
                Throw New InvalidOperationException($"{Me.GetType.Name}: invalid name index {parameterName.NameIndex}")
            End If

            _unkInt32 = reader.ReadInt32(IODataType.Any)

            _values = New TArray(Of FLinearColor)
            _values.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _parameterName.NameIndex.Write(writer, profile)
            writer.WriteInt32(_unkInt32)
            _values.Write(writer, profile)
        End Sub

    End Class
End Namespace
