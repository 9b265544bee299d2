' Represents one texture file cache on disk. GetData reads a bulk data chunk through TFCData on
' its first request and keeps it in a dictionary keyed by disk offset. Later requests for the same
' offset reuse it, and ClearData drops the entry so the next request reads again. RegisterData
' widens the known start and end offsets, which only feed ToString.
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages.TextureFileCaches

    Public Class TFC
        Implements ITFC

        Private ReadOnly _fileInfo As FileInfo
        ''' <summary>
        ''' One cached chunk per bulk data offset.
        ''' </summary>
        Private ReadOnly _tfcData As New Dictionary(Of Long, TFCData)
        Private ReadOnly _isMainGame As Boolean
        Private ReadOnly _gameComponent As IGameComponent

        ''' <summary>
        ''' -1 means no block has been registered yet.
        ''' </summary>
        Private _startOffset As Long = -1
        Private _endOffset As Long = -1

        Public Sub New(ByVal fileInfo As FileInfo, ByVal gameComponent As IGameComponent)
            If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))

            _fileInfo = fileInfo
            _gameComponent = gameComponent
        End Sub

        Public ReadOnly Property IsMainGame As Boolean Implements ITFC.IsMainGame
            Get
                ' Main game means the owning game component is not DLC.
                Return Not _gameComponent.IsDLC
            End Get
        End Property

        Public ReadOnly Property FileInfo As FileInfo Implements ITFC.FileInfo
            Get
                Return _fileInfo
            End Get
        End Property

        ''' <summary>
        ''' Return decompressed texture data.
        ''' </summary>
        Public Function GetData(ByVal data As IBulkDataStorage, packageProfile As IPackageProfile) As Byte() Implements ITFC.GetData
            Dim chunk As TFCData = Nothing

            If _tfcData.ContainsKey(data.Offset) Then
                chunk = _tfcData(data.Offset)

                ' A second request at a cached offset must describe the same chunk, otherwise it
                ' throws instead of returning the wrong data.
                If Not chunk.AreEqual(data) Then
                    Throw New InvalidOperationException("TFC data mismatch. Requesting two different chunks at the same address")
                End If
            Else
                chunk = New TFCData(data)
                ' The chunk is read before it is added, so a failed read leaves no cache entry.
                chunk.Read(_fileInfo, packageProfile)
                _tfcData.Add(data.Offset, chunk)
            End If

            Return chunk.UncompressedData
        End Function

        ''' <summary>
        ''' Clear the data from the cache
        ''' </summary>
        Public Sub ClearData(ByVal data As IBulkDataStorage) Implements ITFC.ClearData
            ' Clearing an offset that is not cached does nothing.
            If _tfcData.ContainsKey(data.Offset) Then
                _tfcData.Remove(data.Offset)
            End If
        End Sub

        Public Sub RegisterData(dataBlockOnDisk As UDataBlockRange)
            ' Keeps the widest range seen: registering 500-999 and then 100-299 gives start 100,
            ' end 999.
            If _startOffset = -1 OrElse _startOffset > dataBlockOnDisk.Offset Then _startOffset = dataBlockOnDisk.Offset
            If _endOffset = -1 OrElse _endOffset < dataBlockOnDisk.EndOffset Then _endOffset = dataBlockOnDisk.EndOffset
        End Sub

        Public Overrides Function ToString() As String
            ' Shows -1 for both offsets when nothing has been registered.
            Return $"{_fileInfo.Name}: start offset {_startOffset}, end offset {_endOffset}"
        End Function
    End Class

End Namespace
