' Holds three nested expressions and nothing else. Each is created by ExpressionFactory and read
' before the next, and WriteExpressionData emits them in the same order, so the size is just the
' sum of the three. Validation and the reference queries visit _a, _b and _c in turn. The name and
' object lists begin with the base class's entries, while the texture list begins empty.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionSmoothstep
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        ''' <summary>
        ''' Declared on one line, but each field is a separate operand with its own concrete type,
        ''' created and read independently.
        ''' </summary>
        Private _a, _b, _c As ExpressionBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' No extra bytes are added; for example, operands of 12, 12 and 20 bytes give 44.
            Return _a.GetCalculatedLocalDataSize(profile) _
                + _b.GetCalculatedLocalDataSize(profile) _
                + _c.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            ' Starts empty rather than from a base result, so only the operands' textures are
            ' returned.
            Dim ret As New List(Of UObjectReference)

            ret.AddRange(_a.GetTextureReferences)
            ret.AddRange(_b.GetTextureReferences)
            ret.AddRange(_c.GetTextureReferences)

            Return ret
        End Function

        ''' <summary>
        ''' The operands are validated in order, and the first one that throws stops the rest.
        ''' </summary>
        Public Overrides Sub ValidateTextureReference()
            _a.ValidateTextureReference()
            _b.ValidateTextureReference()
            _c.ValidateTextureReference()
        End Sub

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ret.AddRange(_a.GetNameIndices(profile))
            ret.AddRange(_b.GetNameIndices(profile))
            ret.AddRange(_c.GetNameIndices(profile))

            Return ret
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.AddRange(_a.GetObjectReferences(profile))
            ret.AddRange(_b.GetObjectReferences(profile))
            ret.AddRange(_c.GetObjectReferences(profile))

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            ' GetExpression receives the reader, so each operand must finish its Read before the
            ' next is created; swapping lines would misread the stream.
            _a = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _a.Read(reader, profile)
            _b = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _b.Read(reader, profile)
            _c = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _c.Read(reader, profile)
        End Sub

        ''' <summary>
        ''' The write order must mirror ReadExpressionData so that a round trip reproduces the same
        ''' layout.
        ''' </summary>
        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _a.Write(writer, profile)
            _b.Write(writer, profile)
            _c.Write(writer, profile)
        End Sub

    End Class

End Namespace
