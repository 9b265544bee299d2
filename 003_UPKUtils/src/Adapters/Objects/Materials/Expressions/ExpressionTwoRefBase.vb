Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    ''' <summary>
    ''' A base for expressions whose payload is exactly two child expressions, a then b, with no
    ''' fields of their own.
    ''' </summary>
    Public MustInherit Class ExpressionTwoRefBase
        Inherits ExpressionBase

        ''' <summary>
        ''' Used only while reading, to create both children through ExpressionFactory.
        ''' </summary>
        Private ReadOnly _adapterFactory As IAdapterFactory

        ''' <summary>
        ''' Both children stay Nothing until ReadExpressionData runs, and every other member here
        ''' reads them.
        ''' </summary>
        Private _a As ExpressionBase
        Private _b As ExpressionBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        ''' <summary>
        ''' Both children's full sizes; nothing else is written.
        ''' </summary>
        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            ' For children of 8 and 20 bytes the payload is 28 bytes; there is no count or
            ' separator between them.
            Return _a.GetCalculatedLocalDataSize(profile) _
                + _b.GetCalculatedLocalDataSize(profile)
        End Function

        ''' <summary>
        ''' Only the children's textures are returned, a's before b's; unlike the name and object
        ''' lists, the base class adds none here.
        ''' </summary>
        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            Dim ret As New List(Of UObjectReference)

            ret.AddRange(_a.GetTextureReferences)
            ret.AddRange(_b.GetTextureReferences)

            Return ret
        End Function

        ''' <summary>
        ''' a is checked before b, so an exception from a leaves b unchecked.
        ''' </summary>
        Public Overrides Sub ValidateTextureReference()
            _a.ValidateTextureReference()
            _b.ValidateTextureReference()
        End Sub

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            ' Base indices come first, then a's, then b's, following the order of the data.
            Dim ret As New List(Of UNameIndex)(MyBase.GetNameIndices(profile))

            ret.AddRange(_a.GetNameIndices(profile))
            ret.AddRange(_b.GetNameIndices(profile))

            Return ret
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            ' Object references use the same order: base, then a, then b.
            Dim ret As New List(Of UObjectReference)(MyBase.GetObjectReferences(profile))

            ret.AddRange(_a.GetObjectReferences(profile))
            ret.AddRange(_b.GetObjectReferences(profile))

            Return ret
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            ' b starts where a ends, so a is fully read before b is created.
            _a = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _a.Read(reader, profile)
            _b = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _b.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            ' a is written before b, the order ReadExpressionData expects; writing them the other
            ' way round would make a later read take b's bytes as a.
            _a.Write(writer, profile)
            _b.Write(writer, profile)
        End Sub
    End Class
End Namespace
