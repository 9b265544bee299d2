' Collects diagnostic statistics across packages and writes them to the console. The Register
' methods keep running maxima and tallies. RegisterPackage counts texture ids, texture file cache
' names and pixel formats for each texture. Print reports those tallies. Clear empties the lists
' and dictionaries so a new pass can begin.
Imports UPK.Utils
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Utils

    Public Class Stats
        ''' <summary>
        ''' Holds every registered id, including repeats. Its count against _textureKeys gives the
        ''' total versus unique figures in Print.
        ''' </summary>
        Private _textureNames As New List(Of String)()
        Private _textureKeys As New List(Of String)()
        Private _materialNames As New List(Of String)()
        Private _materialKeys As New List(Of String)()
        Private _maxCompSize As Integer
        Private _maxUncompSize As Integer
        Private _minLocalMipSize As Integer
        ''' <summary>
        ''' Maps a TFC name to its texture count. The empty string stands for textures with no
        ''' cache.
        ''' </summary>
        Private _tfcs As New Dictionary(Of String, Integer)()
        Private _textureFormats As New Dictionary(Of UPixelFormat, Integer)()
        Private _filecacheGuids As New List(Of String)()
        Private _maxLocalMipSize As Integer

        ''' <summary>
        ''' The maximum starts at zero, so it prints 0 if nothing larger was ever registered.
        ''' </summary>
        Public Sub RegisterMaxLocalMipSize(size As Integer)
            If size > _maxLocalMipSize Then
                _maxLocalMipSize = size
            End If
        End Sub

        Public Sub PrintMaxLocalMipSize()
            Console.WriteLine($"Max local mip size: {_maxLocalMipSize}")
        End Sub

        Public Sub RegisterCompressedChunkSizes(compSize As Integer, uncompSize As Integer)
            If compSize > _maxCompSize Then
                _maxCompSize = compSize
            End If

            If uncompSize > _maxUncompSize Then
                _maxUncompSize = uncompSize
            End If
        End Sub

        Public Sub PrintMaxCompressedChunkSizes()
            Console.WriteLine($"Max compressed chunk size: {_maxCompSize}, max uncompressed chunk size: {_maxUncompSize}")
        End Sub

        Public Sub RegisterPackage(adapter As IPackageAdapter, resolver As IExternalStorageResolver)
            For i = 0 To adapter.GetTextures().Count - 1
                Dim texture As ITexture2DAdapter = adapter.GetTextures()(i)

                Dim debug = UPK.Utils.Debug.CurrentDebugLevel.Value
                _materialNames.Add(texture.Id)
                ' List.Contains is a linear search, so building the unique lists grows
                ' quadratically with the number of textures.
                If Not _materialKeys.Contains(texture.Id) Then
                    _materialKeys.Add(texture.Id)
                End If
            Next

            For i = 0 To adapter.GetTextures().Count - 1
                Dim texture As ITexture2DAdapter = adapter.GetTextures()(i)

                Dim debug = UPK.Utils.Debug.CurrentDebugLevel.Value
                _textureNames.Add(texture.Id)
                If Not _textureKeys.Contains(texture.Id) Then
                    _textureKeys.Add(texture.Id)
                End If

                Dim tfcName As String = String.Empty

                ' The cache name is looked up only when the texture names one. If the resolver
                ' returns Nothing for mip 0, the texture is counted under the empty key.
                If Not String.IsNullOrEmpty(texture.TextureFileCacheName) AndAlso texture.GetTFCName(resolver, 0) IsNot Nothing Then
                    tfcName = texture.GetTFCName(resolver, 0)
                End If

                If _tfcs.ContainsKey(tfcName) Then
                    _tfcs(tfcName) += 1
                Else
                    _tfcs.Add(tfcName, 1)
                End If

                ' Textures with NotSupported pixel formats still count toward the TFC tally but
                ' are left out of the format breakdown.
                If Not texture.PixelFormat = UPixelFormat.NotSupported Then
                    If _textureFormats.ContainsKey(texture.PixelFormat) Then
                        _textureFormats(texture.PixelFormat) += 1
                    Else
                        _textureFormats.Add(texture.PixelFormat, 1)
                    End If
                End If

                If Not _filecacheGuids.Contains(texture.Id) Then
                    _filecacheGuids.Add(texture.Id)
                End If
            Next
        End Sub

        Public Sub Print()
            Console.WriteLine($"{_textureNames.Count} texture(s), {_textureKeys.Count} unique id(s)")
            ' Ordering by key puts the empty name first, so the "No TFC" line prints before the
            ' named caches.
            Dim orderedTfcs = _tfcs.ToArray().OrderBy(Function(x) x.Key)

            For Each tfc In orderedTfcs
                If String.IsNullOrEmpty(tfc.Key) Then
                    Console.WriteLine($"No TFC: {tfc.Value} texture(s)")
                Else
                    Console.WriteLine($"{tfc.Key}: {tfc.Value} texture(s)")
                End If
            Next

            ' Formats print in dictionary enumeration order, not sorted.
            For Each item In _textureFormats
                Console.WriteLine($"{item.Key}: {item.Value} texture(s)")
            Next
        End Sub

        Public Sub Clear()
            _textureNames.Clear()
            _materialNames.Clear()
            _textureKeys.Clear()
            _materialKeys.Clear()
            _tfcs.Clear()
            _textureFormats.Clear()
            _filecacheGuids.Clear()
        End Sub

    End Class

End Namespace
