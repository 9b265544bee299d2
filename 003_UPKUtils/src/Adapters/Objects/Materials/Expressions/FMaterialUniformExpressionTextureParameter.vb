Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionTextureParameter
        Inherits FMaterialUniformExpressionTexture

        Private _parameterName As INameAdapter

        ''' <summary>
        ''' Adds a name index that is read and written before the texture reference, as the base's
        ''' extra block.
        ''' </summary>
        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result As New List(Of UNameIndex)
            result.AddRange(MyBase.GetNameIndices(profile))
            ' The parameter name is reported alongside the base's names so the name table can
            ' account for it.
            result.Add(_parameterName.NameIndex)
            Return result
        End Function

        Protected Overrides Function GetExtraDataSize(ByVal profile As IPackageProfile) As Int64
            ' The extra size is just the name index's local size, matching the single Write in
            ' WriteExtraData.
            Return _parameterName.NameIndex.GetCalculatedLocalDataSize(profile)
        End Function

        Protected Overrides Sub ReadExtraData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Dim tmpParameterName As New UNameIndex
            tmpParameterName.Read(reader, profile)
            _parameterName = _adapterFactory.CreateNameAdapter(tmpParameterName)
            ' An index the adapter rejects stops the read at once, so later calls never see an
            ' invalid name.
            If Not _parameterName.GetIsValid() Then
                Throw New InvalidOperationException($"{Me.GetType().Name}: invalid name index {tmpParameterName.NameIndex}")
            End If
        End Sub

        Protected Overrides Sub WriteExtraData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _parameterName.NameIndex.Write(writer, profile)
        End Sub
    End Class
End Namespace
