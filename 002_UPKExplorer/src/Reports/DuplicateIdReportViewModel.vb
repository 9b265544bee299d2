' Builds a read-only dialog report that analyses texture instances across game packages and
' suggests an ObjectIdFormat setting. The constructor does all the work at once. It flattens the
' repository's identified textures into definitions and instances, groups the instances by package
' path, and classifies each package. It then estimates how many extra textures each strategy would
' duplicate. In the mixed case, GetRecommendation joins the two estimate helpers into multi-line
' text. Title, Packages and Recommendation only expose the results, and OnDispose drops the
' package list.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Explorer.Repositories
Imports UPK.Utils.Adapters
Imports System.IO

Namespace Reports
Public Class DuplicateIdReportViewModel : Inherits DialogViewModelBase

    Private _Title As String
    Private _Packages As IEnumerable(Of PackageReport)
    Private _Recommendation As String

    ''' <summary>
    ''' These three strings are both the displayed per-package recommendation and the sentinel
    ''' values the constructor compares against, so they must stay distinct from one another.
    ''' </summary>
    Private Shared _uniqueId As String = "ObjectIdFormat = 0"
    Private Shared _groupedId As String = "ObjectIdFormat = 1"
    Private Shared _anyId As String = "N/A"

    Public Sub New(gameDir As DirectoryInfo, repository As TextureRepository)
        MyBase.New(False)
        Dim textureDefinitions As ITextureDefinition() = repository.IdentifiedTextures.SelectMany(Function(x) x.Definitions).ToArray()
        Dim totalTextureDefinitionCount As Integer = textureDefinitions.Count
        Dim allGameInstances As ITextureInstance() = textureDefinitions.SelectMany(Function(x) x.Instances).OfType(Of ITextureInstance).ToArray()
        Dim allGameByPackage As IGrouping(Of String, ITextureInstance)() = allGameInstances.GroupBy(Function(x) x.Package.RelativePathFileName).OrderBy(Function(x) x.Key).ToArray()

        _Title = $"{gameDir.Name}: Object Id analysis report ({allGameByPackage.Count()} packages, {totalTextureDefinitionCount} unique textures with {allGameInstances.Count()} instances)"
        Dim packages As New Dictionary(Of String, PackageReport)

        For Each info As IGrouping(Of String, ITextureInstance) In allGameByPackage
            Dim packageReport As New PackageReport()
            packageReport.PackageName = info.Key
            ' Each instance lands in exactly one of the four counts, by whether it is
            ' multi-instance and whether its duplicate check is anything other than None.
            packageReport.SingleTextureCount = info.Count(Function(x) Not x.IsMultiInstance AndAlso x.DuplicateIdCheck = DuplicateIdCheck.[None])
            packageReport.SingleDuplicateCount = info.Count(Function(x) Not x.IsMultiInstance AndAlso x.DuplicateIdCheck <> DuplicateIdCheck.[None])
            packageReport.MultiInstanceCount = info.Count(Function(x) x.IsMultiInstance AndAlso x.DuplicateIdCheck = DuplicateIdCheck.[None])
            packageReport.MultiDuplicateCount = info.Count(Function(x) x.IsMultiInstance AndAlso x.DuplicateIdCheck <> DuplicateIdCheck.[None])

            ' Any duplicate forces format 0. Otherwise, multi-instance textures favour format 1. A
            ' package with only plain single textures gets N/A and fits either.
            If (packageReport.SingleDuplicateCount > 0 OrElse packageReport.MultiDuplicateCount > 0) Then
                packageReport.Recommendation = _uniqueId
            ElseIf packageReport.MultiInstanceCount > 0 Then
                packageReport.Recommendation = _groupedId
            Else
                packageReport.Recommendation = _anyId
            End If

            packages.Add(info.Key, packageReport)
        Next

        ' Estimate dupplication increase
        Dim dupplicateTextureCount As Integer = 0
        ' For each definition used more than once, instances in format-0 packages count as
        ' separate copies, capped at count - 1 because one copy remains the original. For example,
        ' 3 instances all in format-0 packages add 2, two of three add 2, and one of three adds 1.
        For Each item As ITextureDefinition In textureDefinitions
            Dim count As Integer = item.Instances.Count
            If count > 1 Then
                ' The lookup cannot miss, because each instance's package key was added to the
                ' dictionary in the loop above.
                Dim markedDupplicate As Integer = item.Instances.Count(Function(x) packages(x.Package.RelativePathFileName).Recommendation = _uniqueId)
                If markedDupplicate > 0 Then
                    dupplicateTextureCount += Math.Min(markedDupplicate, count - 1)
                End If
            End If
        Next

        ' Perperpackage estimate
        Dim totalTextureCount As Integer = repository.Textures.Count
        Dim perPackageIncreaseCount As Integer = dupplicateTextureCount
        ' This is percentage growth over the definition count: 10 extra on 200 definitions gives
        ' 210/200*100-100 = 5. Integer / Integer yields a Double, so zero definitions give NaN
        ' rather than an exception.
        Dim perPackagePercentIncrease As Double = (perPackageIncreaseCount + totalTextureDefinitionCount) / totalTextureDefinitionCount * 100 - 100

        Dim perObtDupplicateCount As Integer = 0
        Dim perObjTotalTextures As Integer = 0

        ' For textures with several definitions, the definition with the fewest instances stays as
        ' it is, and every other definition adds its instances minus one. For example, definitions
        ' with 1, 3 and 4 instances add 2 + 3 = 5 duplicates and 7 to the object total.
        For Each item As IdentifiedTexture In repository.IdentifiedTextures.Where(Function(x) x.Definitions.Count > 1).ToArray()
            Dim instanceList = item.Definitions.OrderBy(Function(x) x.Instances.Count).ToArray()
            For i As Integer = 1 To instanceList.Count() - 1
                perObtDupplicateCount += instanceList(i).Instances.Count - 1
                perObjTotalTextures += instanceList(i).Instances.Count
            Next
        Next

        Dim perObjtextureIncreasePercent As Double = (perObtDupplicateCount + totalTextureDefinitionCount) / totalTextureDefinitionCount * 100 - 100
        ' If every package is N/A, this first branch wins, so the advice is format 1.
        If packages.Values.All(Function(x) x.Recommendation = _groupedId OrElse x.Recommendation = _anyId) Then
            _Recommendation = "Recommendation: Set ObjectIdFormat = 1 for the whole game. No texture would be duplicated."
        ElseIf packages.Values.All(Function(x) x.Recommendation = _uniqueId OrElse x.Recommendation = _anyId) Then
            _Recommendation = "Recommendation: Set ObjectIdFormat = 0 for the whole game. No texture would be duplicated."
        Else
            Dim perPackageRecommend1 As PackageReport() = packages.Values.Where(Function(x) x.Recommendation = _uniqueId).ToArray()
            Dim perPackageRecommend2 As PackageReport() = packages.Values.Where(Function(x) x.Recommendation = _groupedId).ToArray()
            ' Ties fall to the Else branch, which favours format 1 for the whole game. Both
            ' branches pass the format-0 package count as the per-package figure.
            If perPackageRecommend1.Count() > perPackageRecommend2.Count() Then
                _Recommendation = GetRecommendation($"Recommendation: Set ObjectIdFormat = 0 for the whole game, ObjectIdFormat = 1 for {perPackageRecommend2.Count()} package(s).", perPackageRecommend1.Count(), perPackageIncreaseCount, perPackagePercentIncrease, perObjTotalTextures, perObtDupplicateCount, perObjtextureIncreasePercent)
            Else
                _Recommendation = GetRecommendation($"Recommendation: Set ObjectIdFormat = 1 for the whole game, ObjectIdFormat = 0 for {perPackageRecommend1.Count()} package(s).", perPackageRecommend1.Count(), perPackageIncreaseCount, perPackagePercentIncrease, perObjTotalTextures, perObtDupplicateCount, perObjtextureIncreasePercent)
            End If
        End If

        _Packages = packages.Values
    End Sub

    ''' <summary>
    ''' Puts the headline message, the per-package estimate and the per-object estimate on separate
    ''' lines.
    ''' </summary>
    Private Function GetRecommendation(message As String, perPackageDeclaration As Integer, textureIncreaseCount As Integer, textureIncreasePercent As Double,
                                       perObjectDeclaration As Integer, perObjtextureIncreaseCount As Integer, perObjtextureIncreasePercent As Double) As String

        Return String.Concat(message, Environment.NewLine,
            GetDupplicatePerPackageIncreaseEstimate(perPackageDeclaration, textureIncreaseCount, textureIncreasePercent),
            Environment.NewLine,
            GetDupplicatePerObjectIncreaseEstimate(perObjectDeclaration, perObjtextureIncreaseCount, perObjtextureIncreasePercent))
    End Function

    ''' <summary>
    ''' A zero increase gets a fixed sentence instead of the count and percentage.
    ''' </summary>
    Private Function GetDupplicatePerPackageIncreaseEstimate(perPackageDeclaration As Integer, textureIncreaseCount As Integer, textureIncreasePercent As Double) As String
        If (textureIncreaseCount = 0) Then
            Return $"Setting ObjectIdFormat = 0 on {perPackageDeclaration} packages: No texture would be duplicated."
        Else
            Return $"Setting ObjectIdFormat = 0 on {perPackageDeclaration} packages: {textureIncreaseCount} extra textures would be duplicates (count increased by {textureIncreasePercent:0.00}%)."
        End If
    End Function

    ''' <summary>
    ''' Mirrors the per-package line, but its declaration count is the instance total summed in the
    ''' per-object loop.
    ''' </summary>
    Private Function GetDupplicatePerObjectIncreaseEstimate(perObjectDeclaration As Integer, textureIncreaseCount As Integer, textureIncreasePercent As Double) As String
        If (textureIncreaseCount = 0) Then
            Return $"Setting ObjectIdFormat = 0 on {perObjectDeclaration} objects: No texture would be duplicated."
        Else
            Return $"Setting ObjectIdFormat = 0 on {perObjectDeclaration} objects: {textureIncreaseCount} extra textures would be duplicates (count increased by {textureIncreasePercent:0.00}%)."
        End If
    End Function

    Public ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property

    Public ReadOnly Property Packages As IEnumerable(Of PackageReport)
        Get
            Return _Packages
        End Get
    End Property

    Public ReadOnly Property Recommendation As String
        Get
            Return _Recommendation
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        ' Releases the package list before the base class disposes.
        _Packages = Nothing
        MyBase.OnDispose()
    End Sub

End Class
End Namespace
