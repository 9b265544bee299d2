' Base for dialog view models that show a sorted collection of reference items and track how many
' of them are resolved. The constructor calls the overridden CreateItemViewModel and SortItems,
' subscribes to each item's PropertyChanged event and computes the counts. When an item reports
' IsResolved, UpdateIsResolved recounts and raises change notifications for the collection.
' OnDispose unsubscribes from each item and disposes it.
Imports System.ComponentModel
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.ImportObjects
    Public MustInherit Class ReferenceCollectionViewModelBase(Of TEntryExport, TItem As ReferenceViewModelBase(Of TEntryExport))
        Inherits ViewModelBase

        Public ReadOnly Property Items As IEnumerable(Of TItem)
        Public ReadOnly Property ItemCount As Integer
        Public ReadOnly Property ResolvedItemCount As Integer

        Protected MustOverride Function CreateItemViewModel(package As IPackageAdapter, value As TEntryExport, parentPackageName As String,
                                                            dialogDisplayer As IDialogDisplayer) As TItem

        Protected MustOverride Function SortItems(items As IEnumerable(Of TItem)) As IEnumerable(Of TItem)

        Public Sub New(package As IPackageAdapter, objectReferences As IEnumerable(Of TEntryExport), parentPackageName As String,
                       dialogDisplayer As IDialogDisplayer)

            ' The overridden methods run inside the base constructor, before any derived
            ' constructor code. Select is lazy, so SortItems must materialise its result, or each
            ' enumeration of Items would build new items and attach new handlers.
            _Items = SortItems(objectReferences.Select(Function(x)
                                                           Dim ref = CreateItemViewModel(package, x, parentPackageName, dialogDisplayer)

                                                           AddHandler ref.PropertyChanged, AddressOf OnItemPropertyChanged

                                                           Return ref
                                                       End Function))

            ' Items is assigned only here, so ItemCount stays valid after this single count.
            _ItemCount = Items.Count()

            UpdateIsResolved()
        End Sub

        Protected Overrides Sub OnDispose()
            If Items IsNot Nothing Then
                Items.ToList().ForEach(Sub(x)
                                           RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged

                                           x.Dispose()
                                       End Sub)
            End If

            MyBase.OnDispose()
        End Sub

#Region "Is Resolved"
        Public Property IsResolved As Boolean

        ''' <summary>
        ''' Only a change to IsResolved triggers a recount, and other item changes are ignored.
        ''' </summary>
        Private Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "IsResolved" Then
                UpdateIsResolved()
            End If
        End Sub

        Private Sub UpdateIsResolved()
            _ResolvedItemCount = Items.Count(Function(x) x.IsResolved)

            IsResolved = Items.All(Function(x) x.IsResolved)

            ' Both values are set directly without raising any event, so the change notifications
            ' are raised here by hand.
            OnPropertyChanged("IsResolved")
            OnPropertyChanged("ResolvedItemCount")
        End Sub
#End Region
    End Class
End Namespace
