' Wraps one nested expression together with a 32-bit mask. ReadExpressionData gets the nested
' expression's concrete type from ExpressionFactory, reads it fully, and then reads the mask.
' WriteExpressionData writes them back in that order. Texture validation and texture references
' are passed straight to the nested expression. Name indices and object references are the base
' class's entries followed by the nested expression's entries.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionComponentMask
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _x As ExpressionBase
        Private _mask As UInt32

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The nested expression's full local size plus 4 bytes for the UInt32 mask.
            Return _x.GetCalculatedLocalDataSize(profile) _
                + 4L
        End Function

        Public Overrides Sub ValidateTextureReference()
            _x.ValidateTextureReference()
        End Sub

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' Returns the nested sequence unchanged, because this class holds no texture reference
            ' of its own.
            Return _x.GetTextureReferences
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ret.AddRange(_x.GetNameIndices(profile))

            Return ret
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.AddRange(_x.GetObjectReferences(profile))

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            ' GetExpression receives the reader, so the nested Read must finish before the mask is
            ' read, or the mask would come from the wrong position.
            _x = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _x.Read(reader, profile)
            _mask = reader.ReadUInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _x.Write(writer, profile)
            writer.WriteUInt32(_mask)
        End Sub

    End Class
End Namespace
