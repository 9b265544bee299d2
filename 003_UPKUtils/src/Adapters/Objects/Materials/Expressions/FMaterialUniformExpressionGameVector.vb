' Serializes a single Int32 as its whole expression data, so its size is always a fixed 4 bytes.
' The value is written back exactly as it was read.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionGameVector
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _value As Int32

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' Exactly 4 bytes, matching the single WriteInt32 in WriteExpressionData.
            Return 4L
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(_value)
        End Sub
    End Class

End Namespace
