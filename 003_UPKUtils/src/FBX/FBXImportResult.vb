Imports UPK.Utils.Meshes

Namespace FBX

    ''' <summary>
    ''' Splits vertices into four buckets: Weightless (no weights), UnderWeight (sum below 1.0),
    ''' NormalWeight (exactly 1.0) and OverWeight (above 1.0). All four must be assigned before any
    ''' property here is read, since none checks for Nothing.
    ''' </summary>
    Public Class VertexWeightStat
        ''' <summary>
        ''' checks that all vertices has at least one weight assigned
        ''' </summary>
        Public Property HasRootNodeWeights As Boolean

        Public Property Weightless As VertexWeightNormalizationStat
        Public Property UnderWeight As VertexWeightNormalizationStat
        Public Property NormalWeight As VertexWeightNormalizationStat
        Public Property OverWeight As VertexWeightNormalizationStat

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Valid only when every vertex sums to exactly 1.0 and none carries more weights
                ' than the supported count.
                Return InvalidWeightCount = 0 AndAlso UnsupportedWeightCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Buckets are checked from the lowest weight range upward, so one weightless vertex makes
        ''' this 0.0 whatever the others hold. With all buckets empty it returns OverWeight's
        ''' default 0.0.
        ''' </summary>
        Public ReadOnly Property MinWeight As Double
            Get
                If Weightless.Count > 0 Then
                    Return 0.0
                End If
                If UnderWeight.Count > 0 Then
                    Return UnderWeight.MinWeight
                End If
                If NormalWeight.Count > 0 Then
                    Return 1.0
                End If

                Return OverWeight.MinWeight

            End Get
        End Property

        ''' <summary>
        ''' Buckets are checked from the highest range downward, so any over-weight vertex decides
        ''' the result.
        ''' </summary>
        Public ReadOnly Property MaxWeight As Double
            Get
                If OverWeight.Count > 0 Then
                    Return OverWeight.MaxWeight
                End If
                If NormalWeight.Count > 0 Then
                    Return 1.0
                End If
                If UnderWeight.Count > 0 Then
                    Return UnderWeight.MaxWeight
                End If

                Return 0.0
            End Get
        End Property

        'we want to bormalize weights below average
        'we can control count and sum of weights
        'but cant control min and max
        '       Normalized
        'Above 0 (higest) (special case - cant fix)
        'Above Avg.
        'Avg.
        'Below Avg. (we can transfer weight from those verticies to bone above Avg.) 
        Public ReadOnly Property UnsupportedWeightCount As Integer
            Get
                ' Weightless is left out: its constructor sets only BelowMaxCount and Count, so
                ' its AboveMaxCount is always 0.
                Return UnderWeight.AboveMaxCount + NormalWeight.AboveMaxCount + OverWeight.AboveMaxCount
            End Get
        End Property
        'There must be only 1 root bone -- UT Mesh only supports 1 bone total
        '    so we assume root bone with index 0
        'we have 2 options
        '1.assign weight for each bone influence, starting from 4th weight (keeps data useful for other software)
        '   - but ut usually uses single ifluence in game
        '2. Normalize weights in importer -- assigns remainder weight to root bone
        Public ReadOnly Property UnsupportedWeightCountWithAssignRemainderToRoot As Integer
            Get
                '2. assigns root bone weight to all under weights
                Return UnsupportedWeightCount + UnderWeight.EqualMaxCount
            End Get
        End Property

        Public ReadOnly Property InvalidWeightCount As Integer
            Get
                ' Each vertex falls in exactly one bucket, so Count below is the vertex total,
                ' e.g. 2 weightless + 3 under + 10 normal + 0 over gives 5 invalid of 15.
                Return Weightless.Count + UnderWeight.Count + OverWeight.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return InvalidWeightCount + NormalWeight.Count
            End Get
        End Property

        Public ReadOnly Property MaxWeightCount As Integer
            Get
                Return Math.Max(UnderWeight.MaxWeightCount, Math.Max(NormalWeight.MaxWeightCount, OverWeight.MaxWeightCount))
            End Get
        End Property

        'Static mesh imports ignore vertex colors (fbx weight count cannot be 0)
        ''we need to change weight count to 1
        ''Value of weight might be set to 1 (if its non animationnal)

        'Imports weightless as normal static mesh
        'Static Mesh import
        'Weightless
        Public ReadOnly Property IsStaticMeshImport As Boolean
            Get
                ' True only when some vertices are weightless and no vertex carries any weight at
                ' all.
                Return Weightless.Count > 0 AndAlso Not HasWeights
            End Get
        End Property

        'If skeletal mesh is missing root bone weight assignment (imported from BLENDER w/ missing root weights)
        'Exported mesh has missing vertex weights
        Public ReadOnly Property CanBeNormalizedBlenderMissingRootWeights As Boolean
            Get
                ' Needs vertices short of weight, room to add one more weight to every
                ' under-weight vertex, no over-weight vertex, and no weights on the root node.
                Return (Weightless.Count > 0 OrElse UnderWeight.Count > 0) AndAlso UnderWeight.CanAddWeight AndAlso HasWeights AndAlso OverWeight.Count = 0 AndAlso Not HasRootNodeWeights
            End Get
        End Property

        'Skeletal mesh with only unsupported ZERO weights (can be normalized by removing 0 weights and reextracting)
        'Weightless.Count == 0 && UnderWeight.Count == 0 && UnsupportedWeightCount && OverWeight.Count == 0
        'If we limit number of weights by 4 max, then weight count is 5, validation would pass, we have 1 unsupported weight which is 0, so normalized count = 0
        Public ReadOnly Property IsNormalizedWithUnsupportedWeights As Boolean
            Get
                ' Example: with a maximum of 4, a vertex with 5 weights summing to 1.0 sits in
                ' NormalWeight with AboveMaxCount 1, so this is True while IsValid is False.
                Return Weightless.Count = 0 AndAlso UnderWeight.Count = 0 AndAlso OverWeight.Count = 0 AndAlso UnsupportedWeightCount <> 0
            End Get
        End Property

        ''' <summary>
        ''' Weightless is excluded, so this means at least one vertex carries a weight.
        ''' </summary>
        Private ReadOnly Property HasWeights As Boolean
            Get
                Return UnderWeight.Count > 0 OrElse NormalWeight.Count > 0 OrElse OverWeight.Count > 0
            End Get
        End Property

    End Class

    Public Class VertexWeightNormalizationStat

        Public Sub New()

        End Sub

        Public Sub New(weightlessVertexCount As Integer)
            ' Weightless vertices count as below any positive maximum; MinWeight, MaxWeight and
            ' MaxWeightCount stay 0.
            _BelowMaxCount = weightlessVertexCount

            _Count = weightlessVertexCount
        End Sub

        ''' <summary>
        ''' The sequence is enumerated several times below; the caller passes arrays so its filters
        ''' are not re-run for each count.
        ''' </summary>
        Public Sub New(vertexWeights As IEnumerable(Of VertexWeightSummary), maxSupportedWeightsCount As Integer)

            ' An empty sequence leaves every value at 0; Min and Max on an empty sequence would
            ' throw InvalidOperationException.
            If vertexWeights.Any Then
                'below max

                _BelowMaxCount = vertexWeights.Where(Function(x) x.WeightCount < maxSupportedWeightsCount).Count
                ''equal max?
                _EqualMaxCount = vertexWeights.Where(Function(x) x.WeightCount = maxSupportedWeightsCount).Count
                ''above max?
                _AboveMaxCount = vertexWeights.Where(Function(x) x.WeightCount > maxSupportedWeightsCount).Count

                _MinWeight = vertexWeights.Min(Function(x) x.WeightSum)
                _MaxWeight = vertexWeights.Max(Function(x) x.WeightSum)
                _MaxWeightCount = vertexWeights.Max(Function(x) x.WeightCount)

                _Count = vertexWeights.Count
            End If
        End Sub

        Public ReadOnly Property MinWeight As Double
        Public ReadOnly Property MaxWeight As Double
        Public ReadOnly Property MaxWeightCount As Integer
        Public ReadOnly Property BelowMaxCount As Integer
        Public ReadOnly Property EqualMaxCount As Integer
        Public ReadOnly Property AboveMaxCount As Integer
        Public ReadOnly Property Count As Integer

        Public ReadOnly Property CanAddWeight As Boolean
            Get
                ' Adding a weight fits only when every vertex is below the maximum, e.g. with a
                ' maximum of 4 all vertices must have at most 3 weights.
                Return EqualMaxCount = 0 AndAlso AboveMaxCount = 0
            End Get
        End Property

    End Class

    Public Class VertexWeightSummary
        Public Sub New(weightCount As Integer, weightSum As Double)
            _WeightCount = weightCount
            _WeightSum = weightSum
        End Sub

        Public ReadOnly Property WeightCount As Integer
        Public ReadOnly Property WeightSum As Double
    End Class

    Public Class FBXImportResult
        ''' <summary>
        ''' The weight sequence is kept as given and enumerated again on each validation.
        ''' </summary>
        Public Sub New(data As IExtendedGeometryData, vertexWeights As IEnumerable(Of VertexWeightSummary), weightlessVertexCount As Integer, hasRootNodeWeights As Boolean)
            _Data = data
            _VertexWeights = vertexWeights
            _WeightlessVertexCount = weightlessVertexCount
            _HasRootNodeWeights = hasRootNodeWeights
        End Sub

        Public ReadOnly Property Data As IExtendedGeometryData
        Public ReadOnly Property VertexWeights As IEnumerable(Of VertexWeightSummary)

        Public ReadOnly Property WeightlessVertexCount As Integer
        Public ReadOnly Property HasRootNodeWeights As Boolean


        Public Function GetWeightValidation(maxSupportedWeightsCount As Integer) As VertexWeightStat
            Dim weightStat As New VertexWeightStat

            weightStat.Weightless = New VertexWeightNormalizationStat(WeightlessVertexCount)
            weightStat.HasRootNodeWeights = HasRootNodeWeights

            ' Sums are compared exactly against 1.0, so a sum of 0.9999999 lands in UnderWeight.
            If VertexWeights.Any Then
                ''below normal
                weightStat.UnderWeight = New VertexWeightNormalizationStat(VertexWeights.Where(Function(x) x.WeightSum < 1.0).ToArray, maxSupportedWeightsCount)
                ''equal normal
                weightStat.NormalWeight = New VertexWeightNormalizationStat(VertexWeights.Where(Function(x) x.WeightSum = 1.0).ToArray, maxSupportedWeightsCount)
                ''above normal
                weightStat.OverWeight = New VertexWeightNormalizationStat(VertexWeights.Where(Function(x) x.WeightSum > 1.0).ToArray, maxSupportedWeightsCount)
            Else
                ' Empty buckets rather than Nothing let the VertexWeightStat properties read Count
                ' without null checks.
                weightStat.UnderWeight = New VertexWeightNormalizationStat()
                weightStat.NormalWeight = New VertexWeightNormalizationStat()
                weightStat.OverWeight = New VertexWeightNormalizationStat()
            End If

            Dim s1 = weightStat.Weightless.Count
            Dim s2 = weightStat.UnderWeight.Count
            Dim s3 = weightStat.OverWeight.Count
            Dim s4 = weightStat.UnsupportedWeightCount

            Return weightStat
        End Function

    End Class


End Namespace
