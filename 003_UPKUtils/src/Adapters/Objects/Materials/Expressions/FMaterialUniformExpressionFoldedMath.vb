' Holds two nested expressions and an operation byte. ReadExpressionData creates each operand
' through ExpressionFactory and reads it completely before moving to the next, then reads the
' byte; WriteExpressionData mirrors that order. Validation and every reference query visit _a
' first and then _b. The name and object lists begin with the base class's entries, while the
' texture list begins empty.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionFoldedMath
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _a As ExpressionBase
        Private _b As ExpressionBase
        ''' <summary>
        ''' A raw operation code that is stored and written back as read; nothing in this class
        ''' interprets it.
        ''' </summary>
        Private _op As Byte

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' The two operands' full sizes plus 1 byte for _op; for example, operands of 20 and 12
            ' bytes give 33.
            Return _a.GetCalculatedLocalDataSize(profile) _
                + _b.GetCalculatedLocalDataSize(profile) _
                + 1L
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' Starts empty rather than from a base result, so only the operands' textures are
            ' returned.
            Dim ret As New List(Of UObjectReference)

            ret.AddRange(_a.GetTextureReferences)
            ret.AddRange(_b.GetTextureReferences)

            Return ret
        End Function

        Public Overrides Sub ValidateTextureReference()
            _a.ValidateTextureReference()
            _b.ValidateTextureReference()
        End Sub


        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ret.AddRange(_a.GetNameIndices(profile))
            ret.AddRange(_b.GetNameIndices(profile))

            Return ret
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.AddRange(_a.GetObjectReferences(profile))
            ret.AddRange(_b.GetObjectReferences(profile))

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            _a = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            ' GetExpression receives the reader, so _a must be read completely before _b is
            ' created; otherwise _b would start in the middle of _a's data.
            _a.Read(reader, profile)
            _b = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _b.Read(reader, profile)
            _op = reader.ReadByte
        End Sub

        ''' <summary>
        ''' The write order must match the read exactly, or a round trip would produce a misaligned
        ''' stream.
        ''' </summary>
        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _a.Write(writer, profile)
            _b.Write(writer, profile)
            writer.WriteByte(_op)
        End Sub

    End Class
End Namespace
