' Collects the texture results of one updated package under the package's name without extension
' and indexes them by object name for lookup. The constructor builds the index once from the
' supplied sequence. GetTextureUpdateResults then flattens the matches for a list of names and
' gives nothing for names that are absent.
Namespace Adapters.Updaters.Results

  Public Class PackageUpdateResult
    Implements IPackageUpdateResult

    Private ReadOnly _nameWithoutExtension As String
    Private ReadOnly _textureUpdateResults As IEnumerable(Of ITextureUpdateResult)
    ''' <summary>
    ''' Several results may share one object name, so each key maps to an array holding all of them
    ''' in input order.
    ''' </summary>
    Private ReadOnly _textureUpdateResultsByObjectName As New Dictionary(Of String, IEnumerable(Of ITextureUpdateResult))

    Public Sub New(nameWithoutExtension As String, textureUpdateResults As IEnumerable(Of ITextureUpdateResult))
      If String.IsNullOrEmpty(nameWithoutExtension) Then
        Throw New ArgumentNullException(NameOf(nameWithoutExtension))
      End If

      If textureUpdateResults Is Nothing Then
        Throw New ArgumentNullException(NameOf(textureUpdateResults))
      End If

      _nameWithoutExtension = nameWithoutExtension

      _textureUpdateResults = textureUpdateResults

      ' A repeated name rebuilds its array with the new result appended, so a second texture with
      ' the same name turns a one-element array into a two-element one.
      For Each textureResult In textureUpdateResults
        If _textureUpdateResultsByObjectName.ContainsKey(textureResult.ObjectId.ObjectName) Then
          _textureUpdateResultsByObjectName(textureResult.ObjectId.ObjectName) = _textureUpdateResultsByObjectName(textureResult.ObjectId.ObjectName).Append(textureResult).ToArray()
        Else
          _textureUpdateResultsByObjectName.Add(textureResult.ObjectId.ObjectName, {textureResult})
        End If
      Next
    End Sub

    Public ReadOnly Property PackageName As String Implements IPackageUpdateResult.PackageName
      Get
        Return _nameWithoutExtension
      End Get
    End Property


    Public ReadOnly Property TextureUpdateResults As IEnumerable(Of ITextureUpdateResult) Implements IPackageUpdateResult.TextureUpdateResults
      Get
        Return _textureUpdateResults
      End Get
    End Property

    Public Function GetTextureUpdateResults(objectNames As IEnumerable(Of String)) As IEnumerable(Of ITextureUpdateResult) Implements IPackageUpdateResult.GetTextureUpdateResults
      ' Results come out in the order of objectNames, with each name's matches grouped together; a
      ' name listed twice yields its results twice, and ToArray runs the lookup immediately.
      Return objectNames.SelectMany(AddressOf GetTextureUpdateResult).ToArray()
    End Function

    Private Function GetTextureUpdateResult(objectName As String) As IEnumerable(Of ITextureUpdateResult)
      If _textureUpdateResultsByObjectName.ContainsKey(objectName) Then
        Return _textureUpdateResultsByObjectName(objectName)
      Else
        Return {}
      End If
    End Function


    Public Overrides Function ToString() As String
      ' Count walks the stored sequence to report how many results were supplied.
      Return $"PackageUpdateResult: {_nameWithoutExtension}, Textures, {_textureUpdateResults.Count}"
    End Function

  End Class
End Namespace
