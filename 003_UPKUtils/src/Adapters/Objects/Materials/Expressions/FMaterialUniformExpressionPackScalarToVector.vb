' Combines four nested expressions stored back to back, with no other fields. Each operand is
' created by ExpressionFactory and read completely before the next one is created.
' WriteExpressionData emits _a through _d in the same order. Texture validation and every
' reference query go through the four operands in turn. The name and object lists begin with the
' base class's entries, while the texture list begins empty.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionPackScalarToVector
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        ''' <summary>
        ''' The four operands are independent and may have different concrete expression types, so
        ''' each one reports its own size and references.
        ''' </summary>
        Private _a As ExpressionBase
        Private _b As ExpressionBase
        Private _c As ExpressionBase
        Private _d As ExpressionBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' No trailing fields, so the result is just the sum; for example, operands of 16, 16,
            ' 20 and 8 bytes give exactly 60.
            Return _a.GetCalculatedLocalDataSize(profile) _
                + _b.GetCalculatedLocalDataSize(profile) _
                + _c.GetCalculatedLocalDataSize(profile) _
                + _d.GetCalculatedLocalDataSize(profile)
        End Function

        ''' <summary>
        ''' Validation stops at the first operand that throws, so the later operands are not
        ''' checked.
        ''' </summary>
        Public Overrides Sub ValidateTextureReference()
            _a.ValidateTextureReference()
            _b.ValidateTextureReference()
            _c.ValidateTextureReference()
            _d.ValidateTextureReference()
        End Sub

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' Starts empty rather than from a base result, so only textures found in the four
            ' operands are returned.
            Dim ret As New List(Of UObjectReference)

            ret.AddRange(_a.GetTextureReferences)
            ret.AddRange(_b.GetTextureReferences)
            ret.AddRange(_c.GetTextureReferences)
            ret.AddRange(_d.GetTextureReferences)

            Return ret
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            ' Begins with the base class's indices, then appends each operand's indices in order;
            ' duplicates are not removed.
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ret.AddRange(_a.GetNameIndices(profile))
            ret.AddRange(_b.GetNameIndices(profile))
            ret.AddRange(_c.GetNameIndices(profile))
            ret.AddRange(_d.GetNameIndices(profile))

            Return ret
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.AddRange(_a.GetObjectReferences(profile))
            ret.AddRange(_b.GetObjectReferences(profile))
            ret.AddRange(_c.GetObjectReferences(profile))
            ret.AddRange(_d.GetObjectReferences(profile))

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            ' GetExpression receives the reader, so each operand's Read must finish before the
            ' next one is created; reordering these lines would misalign the stream.
            _a = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _a.Read(reader, profile)
            _b = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _b.Read(reader, profile)
            _c = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _c.Read(reader, profile)
            _d = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _d.Read(reader, profile)
        End Sub
        ''' <summary>
        ''' Must mirror ReadExpressionData's order exactly, or reading the written data back would
        ''' pair the wrong bytes with each operand.
        ''' </summary>
        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _a.Write(writer, profile)
            _b.Write(writer, profile)
            _c.Write(writer, profile)
            _d.Write(writer, profile)
        End Sub

    End Class
End Namespace
