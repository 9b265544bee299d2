' Extends the texture expression with a single Int32 index. It overrides the base class's
' extra-data hooks for sizing, reading and writing, and those three overrides must stay consistent
' with each other.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionFlipbookParameter
        Inherits FMaterialUniformExpressionTexture

        Private _index As Int32

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name, adapterFactory)
        End Sub

        Protected Overrides Function GetExtraDataSize(profile As IPackageProfile) As Long
            ' A fixed 4 bytes, matching the one Int32 handled by ReadExtraData and WriteExtraData.
            Return 4L
        End Function

        Protected Overrides Sub ReadExtraData(reader As IUBinaryReader, profile As IPackageProfile)
            _index = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExtraData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(_index)
        End Sub

    End Class
End Namespace
