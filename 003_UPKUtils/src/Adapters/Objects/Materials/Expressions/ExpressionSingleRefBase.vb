Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    ''' <summary>
    ''' A base for expressions whose payload is exactly one child expression, with no fields of
    ''' their own.
    ''' </summary>
    Public MustInherit Class ExpressionSingleRefBase
        Inherits ExpressionBase

        ''' <summary>
        ''' Kept only so that ReadExpressionData can create the child through ExpressionFactory.
        ''' </summary>
        Private ReadOnly _adapterFactory As IAdapterFactory

        ''' <summary>
        ''' The one child. It stays Nothing until ReadExpressionData has run, so the size, reference
        ''' and write members here need a completed read.
        ''' </summary>
        Private _x As ExpressionBase

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        ''' <summary>
        ''' The child's full size; nothing else is written.
        ''' </summary>
        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            Return _x.GetCalculatedLocalDataSize(profile)
        End Function

        ''' <summary>
        ''' Only the child's textures are returned; unlike the name and object lists, nothing comes
        ''' from the base class.
        ''' </summary>
        Public Overrides Function GetTextureReferences() As IEnumerable(Of UObjectReference)
            Return _x.GetTextureReferences
        End Function

        Public Overrides Sub ValidateTextureReference()
            _x.ValidateTextureReference()
        End Sub

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            ' Starts from the base class's indices, then adds the child's, so names used inside
            ' the child are reported with this expression.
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
            ' The factory consumes the child's name index and Read consumes its payload, leaving
            ' the reader at the end of this expression's data.
            _x = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            _x.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            ' The child is the whole payload, so writing it alone mirrors the read.
            _x.Write(writer, profile)
        End Sub
    End Class
End Namespace
