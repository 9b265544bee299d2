' Models a list of material expressions as stored in a package: an Int32 count followed by one
' record per expression. Each record holds a name index, a type-specific data block and a run of
' trailing bytes whose length depends on the package profile. ExpressionCollection reads the
' count, asks ExpressionFactory for the matching ExpressionBase subclass for each entry and lets
' that expression read itself; writing replays the stored count and each expression's Write. Size,
' name-index, object-reference and texture-reference queries fan out from the collection to the
' individual expressions.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
''' <summary>
''' Subclasses supply only the data block, through three abstract members whose read, write and size
''' must agree.
''' </summary>
Public MustInherit Class ExpressionBase
    Inherits FileDataBase
    Protected ReadOnly _name As INameAdapter
    ''' <summary>
    ''' Trailing bytes read after the data block and written back byte for byte.
    ''' </summary>
    Private _extraBytes As Byte()

    Public Sub New(name As INameAdapter)
        _name = name
    End Sub

    ''' <summary>
    ''' The read size leaves out the name index, which ReadData does not consume; for example 4 data
    ''' bytes and 2 extra bytes give 6.
    ''' </summary>
    Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Long
        Return GetExtraByteCount(profile) + GetCalculatedExpressionDataSize(profile)
    End Function

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' The full size adds the name index that WriteData emits first, keeping the size in step
        ' with the write order.
        Return _name.NameIndex.GetCalculatedLocalDataSize(profile) + GetCalculatedReadSize(profile)
    End Function

    Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
        Return {_name.NameIndex}
    End Function

    Public Overridable Function GetTextureReferences() As IEnumerable(Of UObjectReference)
        Return New UObjectReference() {}
    End Function

    Public Overridable Sub ValidateTextureReference()
    End Sub

    ''' <summary>
    ''' The name is not read here, since it arrives through the constructor, yet WriteData still
    ''' writes it; the extra bytes follow the data block in both directions.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ReadExpressionData(reader, profile)
        _extraBytes = reader.ReadBytes(GetExtraByteCount(profile))
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        _name.NameIndex.Write(writer, profile)
        WriteExpressionData(writer, profile)
        writer.WriteBytes(_extraBytes)
    End Sub

    Protected MustOverride Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
    Protected MustOverride Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
    Protected MustOverride Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)

    ''' <summary>
    ''' Overridable so a subclass can change the trailing byte count; the default comes from the
    ''' package profile.
    ''' </summary>
    Protected Overridable Function GetExtraByteCount(profile As IPackageProfile) As Integer
        Return profile.Material.LegacyMaterialExpressionsExtraByteCount
    End Function
End Class

Public Class ExpressionCollection
    Inherits FileDataBase
    Private ReadOnly _adapterFactory As IAdapterFactory
    Private ReadOnly _values As New List(Of ExpressionBase)
    ''' <summary>
    ''' The count read from the stream header is kept apart from _values, and both Count and
    ''' WriteData use it rather than the list length.
    ''' </summary>
    Private _count As Integer

    Public Sub New(adapterFactory As IAdapterFactory)
        _adapterFactory = adapterFactory
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    Public Overridable Function GetTextureReferences() As IEnumerable(Of UObjectReference)
        Return _values.SelectMany(Function(x) x.GetTextureReferences()).ToArray()
    End Function

    Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
        Return _values.SelectMany(Function(expression) expression.GetObjectReferences(profile)).ToArray()
    End Function

    Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
        Return _values.SelectMany(Function(expression) expression.GetNameIndices(profile)).ToArray()
    End Function

    Public Sub SafeRead(reader As IUBinaryReader, profile As IPackageProfile, endOffset As Long?, arrayName As String)
        _count = reader.ReadInt32(IODataType.Any)

        If endOffset IsNot Nothing Then
            ' endOffset is inclusive, hence the +1: with endOffset 99 and position 90, 10 bytes
            ' remain.
            Dim remainingSize = endOffset - reader.Position + 1
            ' Requires at least 8 bytes per declared expression; in the example above a count of 2
            ' needs 16 and throws.
            If remainingSize < (_count * 8) Then
                Throw New InvalidOperationException($"{arrayName}: cannot read {_count}x{12}B. Remaining size is {remainingSize}B")
            End If
        End If

        ' Results are appended to _values, which is never cleared here, so each collection is read
        ' once.
        For i As Integer = 0 To _count - 1
            ' The factory picks the ExpressionBase subclass for this entry using the reader, and
            ' the expression then reads its own data.
            Dim expression As ExpressionBase = ExpressionFactory.GetExpression(reader, profile, _adapterFactory)
            expression.Read(reader, profile)
            _values.Add(expression)
        Next
    End Sub

    Public Sub ValidateTextureReferences()
        _values.ForEach(Sub(x) x.ValidateTextureReference())
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteInt32(_count)
        For i As Integer = 0 To _count - 1
            _values(i).Write(writer, profile)
        Next
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' 4 bytes for the count plus each expression's full size; two expressions of 20 and 12
        ' bytes give 36.
        Return 4L + _values.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
    End Function

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ' No end offset is passed, so SafeRead skips its remaining-size check.
        SafeRead(reader, profile, Nothing, Nothing)
    End Sub
End Class

''' <summary>
''' Expressions without a data block serialize as only the name index followed by the extra bytes.
''' </summary>
Public MustInherit Class ExpressionEmptyBase
    Inherits ExpressionBase
    Public Sub New(name As INameAdapter)
        MyBase.New(name)
    End Sub

    Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
    End Sub

    Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
    End Sub

    Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
        Return 0
    End Function
End Class
End Namespace
