' Builds wireframe drawings of one UV channel of a mesh for a WPF view. The constructor starts
' InitializeAsync, which runs LoadRenderData on a worker thread and then turns the returned
' segments into a StreamGeometry of triangle outlines plus a second geometry of tile grid lines,
' raising change notices so bindings pick them up. LoadRenderData gathers the UVs three per
' triangle across all sections and fits their whole-number bounding range into a square canvas
' split into equal tiles. It emits three segments per triangle in order, flagging repeated edges
' so each edge is stroked only once.
Imports System.Windows.Media.Imaging
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Core.Meshes

Namespace Meshes.UVs
    Partial Public Class UVSetViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Edge length in pixels of the square canvas; the whole tile grid always spans exactly
        ''' this size, however many tiles there are.
        ''' </summary>
        Private _canvasSize As Double = 2048

        Private ReadOnly _meshSections As IEnumerable(Of IMeshSectionAdapter)

        ''' <summary>
        ''' Set only at the end of InitializeAsync, so a call made while a first one is still
        ''' awaiting its data will run the whole build again.
        ''' </summary>
        Private _isInitialized As Boolean

        ''' <summary>
        ''' UV channel number passed to each section's GetUVs.
        ''' </summary>
        Private _Index As Integer

        Public Sub New(index As Integer, meshSections As IEnumerable(Of IMeshSectionAdapter))
            _Index = index
            _meshSections = meshSections

            ' Not awaited, so the constructor returns before the geometries exist; they start as
            ' Nothing until the change notices fire.
            InitializeAsync()
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        Private _UVGeometry As System.Windows.Media.StreamGeometry

        Private _BoundGeometry As System.Windows.Media.StreamGeometry

        Private _Image As RenderTargetBitmap

        Private _CanvasSizeU As Double
        Public ReadOnly Property CanvasSizeU As Double
            Get
                Return _CanvasSizeU
            End Get
        End Property

        Private _CanvasSizeV As Double
        Public ReadOnly Property CanvasSizeV As Double
            Get
                Return _CanvasSizeV
            End Get
        End Property

        Public ReadOnly Property UVGeometry As System.Windows.Media.StreamGeometry
            Get
                Return _UVGeometry
            End Get
        End Property

        Public ReadOnly Property BoundGeometry As System.Windows.Media.StreamGeometry
            Get
                Return _BoundGeometry
            End Get
        End Property

        Public ReadOnly Property Image As RenderTargetBitmap
            Get
                Return _Image
            End Get
        End Property

        ''' <summary>
        ''' Loads all UVs of given UV set from all mesh sections and converts them to render segments
        ''' so they can be rendered as wireframe
        ''' </summary>
        Private Function LoadRenderData() As RenderData
            'Get all UVs and coordinates
            Dim allUVs As New List(Of FMeshUVFloat)

            For Each bin In _meshSections
                Dim uvArray = bin.GetUVs(Index)
                Dim triangleIndices = bin.TriangleIndices
                ' Integer division drops any trailing indices that do not form a whole triangle.
                ' Each triangle's UVs are appended as a consecutive triple, which the segment loop
                ' below depends on.
                For triangleIndex = 0 To (triangleIndices.Count \ 3 - 1)
                    Dim indexIndex1 = triangleIndices(3 * triangleIndex)
                    Dim indexIndex2 = triangleIndices(3 * triangleIndex + 1)
                    Dim indexIndex3 = triangleIndices(3 * triangleIndex + 2)

                    Dim uv1 = uvArray(indexIndex1)
                    Dim uv2 = uvArray(indexIndex2)
                    Dim uv3 = uvArray(indexIndex3)

                    allUVs.Add(uv1)
                    allUVs.Add(uv2)
                    allUVs.Add(uv3)
                Next
            Next

            Dim result As New List(Of RenderSegment)()
            Dim tileSize As Double = _canvasSize
            Dim tileCount As Integer = 1

            ' With no UVs, the result keeps one tile of full canvas size and no segments, so both
            ' geometries come out empty.
            If allUVs.Any() Then
                'Calculate number of tiles
                Dim minU = allUVs.Min(Function(x) x.U)
                Dim minV = allUVs.Min(Function(x) x.V)
                Dim maxU = allUVs.Max(Function(x) x.U)
                Dim maxV = allUVs.Max(Function(x) x.V)

                Dim originU = GetFloor(minU)
                Dim originV = GetFloor(minV)
                ' Tiles cover whole UV units from the floor of the minimum to the ceiling of the
                ' maximum, with at least 1 tile when the range has zero width. For example, U from
                ' -0.5 to 1.2 gives origin -1 and 3 tiles, while V from 0 to 1 gives 1 tile.
                Dim tileCountU = Math.Max(GetCeiling(maxU) - originU, 1)
                Dim tileCountV = Math.Max(GetCeiling(maxV) - originV, 1)

                tileCount = Math.Max(tileCountU, tileCountV)
                ' The larger count is used on both axes, so tiles stay square. In the example
                ' above, 3 tiles gives a tile size of 2048 / 3 ≈ 682.67 pixels.
                tileSize = _canvasSize / tileCount

                'Create all render segments
                Dim renderKeys As New List(Of ULong)
                For triangleIndex = 0 To (allUVs.Count \ 3 - 1)
                    Dim origin = CreatePoint(allUVs(3 * triangleIndex), originU, originV, tileSize)
                    Dim p2 = CreatePoint(allUVs(3 * triangleIndex + 1), originU, originV, tileSize)
                    Dim p3 = CreatePoint(allUVs(3 * triangleIndex + 2), originU, originV, tileSize)

                    ' Segment order (p1→p2, p2→p3, p3→p1) is the contract InitializeAsync reads
                    ' back when it draws each triangle.
                    AddSegment(renderKeys, result, origin, p2)
                    AddSegment(renderKeys, result, p2, p3)
                    AddSegment(renderKeys, result, p3, origin)
                Next
            End If

            Return New RenderData With {.Segments = result, .TileCount = tileCount, .TileSize = tileSize}
        End Function

        Private Function CreatePoint(uv As FMeshUVFloat, originU As Integer, originV As Integer, tileSize As Double) As System.Windows.Point
            'Calculate local coordinates
            Dim x = Math.Round((uv.U - originU) * tileSize, 0)
            Dim y = Math.Round((uv.V - originV) * tileSize, 0)
            Return New System.Windows.Point(x, y)
        End Function

        Private Function GetCeiling(value As Single) As Integer
            Return CType(Math.Ceiling(value), Integer)
        End Function

        Private Function GetFloor(value As Single) As Integer
            Return CType(Math.Floor(value), Integer)
        End Function

        Private Sub AddSegment(keys As List(Of ULong), renderSegments As List(Of RenderSegment), p1 As System.Windows.Point, p2 As System.Windows.Point)
            Dim result = New RenderSegment(p1, p2)
            ' Only the first segment with a given key is stroked. The same edge met later, in
            ' either direction, gets MustRender False because the key is direction independent.
            result.MustRender = Not keys.Contains(result.Key)
            If result.MustRender Then
                keys.Add(result.Key)
            End If
            ' Added even when not rendered, so the list keeps exactly three segments per triangle.
            renderSegments.Add(result)
        End Sub

        Private Class RenderData
            Public Property Segments As IEnumerable(Of RenderSegment)

            Public Property TileSize As Double

            Public Property TileCount As Integer
        End Class

        Partial Private Class RenderSegment

            ''' <summary>
            ''' The key packs both end points rounded to whole pixels, the smaller point first, so a
            ''' segment shared by two triangles gets the same key in either direction.
            ''' </summary>
            Public Sub New(p1 As System.Windows.Point, p2 As System.Windows.Point)
                Me.P1 = p1
                Me.P2 = p2
                Dim a As ULong = (CULng(Math.Round(p1.X)) And &HFFFFUL) << 16 Or (CULng(Math.Round(p1.Y)) And &HFFFFUL)
                Dim b As ULong = (CULng(Math.Round(p2.X)) And &HFFFFUL) << 16 Or (CULng(Math.Round(p2.Y)) And &HFFFFUL)
                ' Each point takes 16 bits per axis, which covers canvas coordinates up to 2048
                ' without collision.
                Key = Math.Min(a, b) << 32 Or Math.Max(a, b)
            End Sub

            Public ReadOnly Property Key As ULong

            Public ReadOnly Property P1 As System.Windows.Point

            Public ReadOnly Property P2 As System.Windows.Point

            Public Property MustRender As Boolean
        End Class

        Public Async Function InitializeAsync() As Task
            If _isInitialized Then
                Return
            End If

            'Load render data
            Dim data = Await Task.Run(AddressOf LoadRenderData)

            'Create geometry to draw UVs
            Dim geometry As New System.Windows.Media.StreamGeometry
            Using geometryContext = geometry.Open()
                ' Reads segments back in triples that match the order in which LoadRenderData
                ' added them.
                For triangleIndex = 0 To (data.Segments.Count \ 3 - 1)
                    Dim segment0 = data.Segments(3 * triangleIndex)
                    Dim segment1 = data.Segments(3 * triangleIndex + 1)
                    Dim segment2 = data.Segments(3 * triangleIndex + 2)

                    ' The figure's closing line runs p3→p1, which is segment2, so its stroke
                    ' follows segment2.MustRender. The figures are outlines only and are not
                    ' filled.
                    geometryContext.BeginFigure(segment0.P1, False, segment2.MustRender)
                    ' Each LineTo is stroked according to the segment it traces, so a shared edge
                    ' is drawn by only one triangle.
                    geometryContext.LineTo(segment1.P1, segment0.MustRender, False)
                    geometryContext.LineTo(segment2.P1, segment1.MustRender, False)
                Next
            End Using
            _UVGeometry = geometry

            'Create geometry to draw tile bounds
            If data.TileCount <= 256 Then
                Dim tileBoundsGeometry As New System.Windows.Media.StreamGeometry
                Using geometryContext As System.Windows.Media.StreamGeometryContext = tileBoundsGeometry.Open()
                    ' Interior lines only, TileCount - 1 of them per axis, each spanning the full
                    ' canvas. With 3 tiles they fall at about 682.67 and 1365.33.
                    For i = 1 To (data.TileCount - 1)
                        geometryContext.BeginFigure(New System.Windows.Point(0, i * data.TileSize), False, True)
                        geometryContext.LineTo(New System.Windows.Point(data.TileCount * data.TileSize, i * data.TileSize), True, False)
                    Next

                    For i = 1 To (data.TileCount - 1)
                        geometryContext.BeginFigure(New System.Windows.Point(i * data.TileSize, 0), False, True)
                        geometryContext.LineTo(New System.Windows.Point(i * data.TileSize, data.TileCount * data.TileSize), True, False)
                    Next
                End Using
                _BoundGeometry = tileBoundsGeometry
            End If

            'Set canvas sizes
            _CanvasSizeU = _canvasSize
            _CanvasSizeV = _canvasSize

            OnPropertyChanged("CanvasSizeU")
            OnPropertyChanged("CanvasSizeV")
            OnPropertyChanged("UVGeometry")
            OnPropertyChanged("BoundGeometry")

            ' Set only after the geometries and notices are done, so an early return happens only
            ' once a build has finished.
            _isInitialized = True
        End Function
    End Class
End Namespace
