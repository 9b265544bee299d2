' Wraps one nested expression and an Int32 flag. ReadExpressionData creates the operand through
' ExpressionFactory, reads it, and then reads the flag; WriteExpressionData mirrors that order.
' Texture validation and texture references are passed to the operand. Name and object lists are
' the base class's entries followed by the operand's entries.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionSine
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _x As ExpressionBase
        ''' <summary>
        ''' Kept as a full Int32 rather than a Boolean, so the exact 4 bytes that were read are
        ''' written back, and the size counts them as 4.
        ''' </summary>
        Private _bIsCosine As Int32

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The operand's full size plus 4 for the flag; for example, a 24-byte operand gives
            ' 28.
            Return _x.GetCalculatedLocalDataSize(profile) _
                + 4L
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' Returns the operand's sequence directly, because this class references no texture
            ' itself.
            Return _x.GetTextureReferences
        End Function

        Public Overrides Sub ValidateTextureReference()
            _x.ValidateTextureReference()
        End Sub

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
            ' GetExpression receives the reader, so the operand must be read completely before the
            ' flag, which follows it in the stream.
            _x = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _x.Read(reader, profile)

            _bIsCosine = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _x.Write(writer, profile)
            writer.WriteInt32(_bIsCosine)
        End Sub
    End Class
End Namespace
