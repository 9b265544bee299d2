' Serializes a named mask parameter as a name index followed by an FLinearColor. It uses the same
' layout, validation and size rule as the vector parameter expression. Fields exist only after
' ReadExpressionData, which must precede size, name-index and write calls. The mask name is the
' only name this class adds to the base's name indices.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionWoundMaskParameter
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory
        Private _maskName As INameAdapter
        Private _maskColor As FLinearColor

        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(ByVal profile As IPackageProfile) As Int64
            ' Name-index size plus color size, the same two parts WriteExpressionData writes in
            ' the same order.
            Return _maskName.NameIndex.GetCalculatedLocalDataSize(profile) + _maskColor.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result As New List(Of UNameIndex)
            result.AddRange(MyBase.GetNameIndices(profile))
            result.Add(_maskName.NameIndex)
            Return result
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim tmpMaskName As New UNameIndex
            tmpMaskName.Read(reader, profile)
            _maskName = _adapterFactory.CreateNameAdapter(tmpMaskName)
            ' A name the adapter reports as invalid ends the read with the raw index in the
            ' message.
            If Not _maskName.GetIsValid() Then
                Throw New InvalidOperationException($"{Me.GetType().Name}: invalid name index {tmpMaskName.NameIndex}")
            End If
            ' The color is created and read only after the name passes validation.
            _maskColor = New FLinearColor
            _maskColor.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteExpressionData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _maskName.NameIndex.Write(writer, profile)
            _maskColor.Write(writer, profile)
        End Sub
    End Class
End Namespace
