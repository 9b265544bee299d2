' Serializes a named vector parameter as a name index followed by an FLinearColor. The name is
' validated on read and reported through GetNameIndices. The size is the sum of the two parts'
' local sizes. Both fields are set only in ReadExpressionData, so it must run before size, name or
' write calls.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions

    Public Class FMaterialUniformExpressionVectorParameter
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory
        Private _colorName As INameAdapter
        Private _colorValue As FLinearColor

        Public Sub New(ByVal name As INameAdapter, ByVal adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(ByVal profile As IPackageProfile) As Int64
            ' The result follows whatever the profile gives as the size of each part, so it stays
            ' equal to the bytes WriteExpressionData emits.
            Return _colorName.NameIndex.GetCalculatedLocalDataSize(profile) + _colorValue.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result As New List(Of UNameIndex)
            result.AddRange(MyBase.GetNameIndices(profile))
            result.Add(_colorName.NameIndex)
            Return result
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            Dim tmpColorName As New UNameIndex
            tmpColorName.Read(reader, profile)
            _colorName = _adapterFactory.CreateNameAdapter(tmpColorName)
            ' Throws before the color is read, so a rejected name leaves the color unread and the
            ' read aborted.
            If Not _colorName.GetIsValid() Then
                Throw New InvalidOperationException($"{Me.GetType().Name}: invalid name index {tmpColorName.NameIndex}")
            End If
            ' A fresh color is created on each read, so no values carry over from an earlier read.
            _colorValue = New FLinearColor
            _colorValue.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _colorName.NameIndex.Write(writer, profile)
            _colorValue.Write(writer, profile)
        End Sub
    End Class
End Namespace
