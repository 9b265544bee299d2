' Edits a package's name table: NamesViewModel wraps each FNameEntry in a NameViewModel row, and
' its overrides send reads, adds and removals to the package's Names table. Rows track edited
' text, character length and byte size, and mark themselves dirty on change. GetPackagePatchEntry
' gathers dirty rows into a TableUpdate, and LoadGamePatch replays one, appending new names and
' overwriting existing ones. GetOrCreateName turns a string into a name index plus numeric suffix,
' adding a name only when nothing matches.
Imports System.ComponentModel
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles
Namespace Packages
''' <summary>
''' Name table editor. Names are read and written through IPackageHeaderAdapter, which
''' IPackageAdapter inherits.
''' </summary>
Public Class NamesViewModel
    Inherits TableViewModelBase(Of NameViewModel, FNameEntry, UPK.Explorer.Packages.Dialogs.CreateNameViewModel)
    Implements INameManager
    ''' <summary>
    ''' Replacement text used by ReplaceAllCommand together with SearchFilter.
    ''' </summary>
    Private _replaceString As String
    Public Sub New(ByVal package As IPackageAdapter, ByVal dialogService As IPackageDialogService)
        MyBase.New(package, dialogService)
    End Sub

    ''' <summary>
    ''' Enabled only when SearchFilter and ReplaceString are both non-empty and the list has items.
    ''' </summary>
    Private _ReplaceAllCommand As ICommand = New RelayCommand(AddressOf ReplaceAllCommandExecute, AddressOf ReplaceAllCommandExecuteCanExecute)
    Public ReadOnly Property ReplaceAllCommand As ICommand
        Get
            Return _ReplaceAllCommand
        End Get
    End Property

    Public Property ReplaceString() As String
        Get
            Return _replaceString
        End Get
        Set(ByVal value As String)
            If Not value = _replaceString Then
                _replaceString = value
                OnPropertyChanged("ReplaceString")
            End If
        End Set
    End Property

    Public Function GetPackagePatchEntry() As TableUpdate(Of FNameEntry)
        ' Counts rows that are not new, that is, entries loaded from the package, and passes the
        ' count as the first TableUpdate argument.
        Dim addedNames = _items.Count(Function(x) Not x.IsNew)
        ' GetEntryUpdate also writes each dirty row's text into its FNameEntry, so building a
        ' patch changes the entries.
        Dim patchedItems = _items.Where(Function(x) x.IsDirty).Select(Function(x) x.GetEntryUpdate()).ToArray()
        Return New TableUpdate(Of FNameEntry)(addedNames, patchedItems)
    End Function

    Public Sub LoadGamePatch(tableUpdate As TableUpdate(Of FNameEntry))
        ' Sorting by index makes new names get appended in the same order as their patch indices.
        Dim orderedEntry = tableUpdate.Entries.OrderBy(Function(x) x.Index).ToArray()
        For Each item In orderedEntry
            If item.IsNew Then
                ' New entries are appended through CreateName; their recorded Index is not used to
                ' place them.
                CreateName((item.Value.Value))
            Else
                ' Existing entries are addressed directly by index, so the index must be inside
                ' the current list.
                _items(item.Index).Value = item.Value.Value
            End If
        Next

    End Sub

    Protected Overrides Function CreateSummaryViewModel(ByVal index As Integer, ByVal item As FNameEntry, ByVal profile As IPackageProfile, ByVal isNew As Boolean) As NameViewModel
        Return New NameViewModel(index, item, profile, isNew)
    End Function

    Protected Overrides Function GetPackageEntries(ByVal package As IPackageAdapter) As IEnumerable(Of FNameEntry)
        Return package.Names.NameEntries
    End Function

    Protected Overrides Sub AddPackageEntry(ByVal package As IPackageAdapter, ByVal entry As FNameEntry)
        _package.Names.AddNameEntry(entry)
    End Sub

    Protected Overrides Sub RemovePackageEntry(ByVal package As IPackageAdapter, ByVal entryIndex As Integer, ByVal vm As NameViewModel)
        package.Names.RemoveNameEntry(entryIndex)
    End Sub

    Protected Overrides Function IsFiltered(ByVal item As NameViewModel, ByVal searchFilter As String) As Boolean
        ' Only the value is lowercased, so matching ignores case only when the filter is already
        ' lowercase.
        Return item.Value.ToLower.Contains(searchFilter)
    End Function

    Protected Overrides Function CreateEntryDialogViewModel(ByVal dialogService As IPackageDialogService) As UPK.Explorer.Packages.Dialogs.CreateNameViewModel
        Return dialogService.CreateNewNameViewModel
    End Function

    Protected Overrides Function CreateEntry(ByVal package As IPackageAdapter, ByVal dialog As UPK.Explorer.Packages.Dialogs.CreateNameViewModel, ByVal lastItem As NameViewModel) As FNameEntry
        Dim header = DirectCast(_package, IPackageHeaderAdapter)
        ' lastItem is Nothing for an empty table, so Nothing is passed as the previous entry.
        Return FNameEntry.Create(header.Profile, dialog.Value, dialog.IsUnicode, lastItem?.Name)
    End Function

    Private Sub ReplaceAllCommandExecute()
        ' Replacement ignores case; rows whose text does not change are not marked dirty, because
        ' the Value setter ignores equal values.
        Items.ToList.ForEach(Sub(x) x.Replace(SearchFilter, _replaceString))
    End Sub


    Private Function ReplaceAllCommandExecuteCanExecute() As Boolean
        Return Not String.IsNullOrEmpty(SearchFilter) AndAlso Not String.IsNullOrEmpty(_replaceString) AndAlso Items.Any()
    End Function

    Public Function CreateName(name As String) As Integer Implements INameManager.CreateName
        Dim header = DirectCast(_package, IPackageHeaderAdapter)
        ' Needs at least one existing entry, since Last throws on an empty sequence.
        Dim entry = FNameEntry.Create(header.Profile, name, False, header.Names.NameEntries.Last)
        AddEntry(entry)
        '-1 Since AddEntry update the index
        Return header.Names.NameEntries.Count - 1
    End Function

    Public Function GetOrCreateName(ByVal value As String) As UNameIndex Implements INameManager.GetOrCreateName
        ' An exact match of the whole string wins first and gives suffix 0.
        Dim findName = _items.FirstOrDefault(Function(x) x.Value = value)
        Dim nameIndex As Integer = -1
        Dim nameSuffix = 0

        If findName IsNot Nothing Then
            nameIndex = findName.Index
        Else
            ' For example, "Tex_3" splits to ("Tex", 4), while "My_Name" stays whole with suffix 0
            ' because "Name" is not an integer.
            Dim splitAsset = Me.Split(value)

            nameSuffix = splitAsset.Item2

            ' The base name is looked up only when a numeric suffix was parsed.
            If nameSuffix > 0 Then findName = _items.FirstOrDefault(Function(x) x.Value = splitAsset.Item1)

            If findName IsNot Nothing Then
                nameIndex = findName.Index
            Else
                ' The name is created without its suffix, so "Tex_3" adds "Tex" and returns suffix
                ' 4.
                nameIndex = Me.CreateName(splitAsset.Item1)
            End If
        End If

        Return New UNameIndex With {
            .NameIndex = nameIndex,
            .Suffix = nameSuffix
        }
    End Function

    Private Function [Split](value As String) As Tuple(Of String, Integer)
        Dim valueWithoutSuffix = value
        Dim suffix = 0
        Dim lastDash = value.LastIndexOf("_")
        If lastDash <> -1 Then
            Dim suffixSize = value.Length - lastDash - 1
            Dim str = value.Substring(lastDash + 1, suffixSize)
            Dim suffixNumber = -1
            ' Text after the last underscore must parse as an integer; "Tex_" gives an empty
            ' string, which fails, so the value stays whole.
            If Int32.TryParse(str, suffixNumber) Then
                valueWithoutSuffix = value.Substring(0, lastDash)
                ' The stored suffix is one more than the written number, so "_0" gives 1 and 0 is
                ' left to mean no suffix.
                suffix = suffixNumber + 1
            End If
        End If
        Return New Tuple(Of String, Integer)(valueWithoutSuffix, suffix)

    End Function
End Class


''' <summary>
''' One editable row of the name table, holding the FNameEntry and the size figures the grid shows.
''' </summary>
Public Class NameViewModel
    Inherits TableItemViewModelBase

    Private _name As FNameEntry
    Private _value As String
    Private _originalValue As String
    Private _lenght As Integer
    Private _dataSize As Integer
    ''' <summary>
    ''' Size of the entry apart from its string bytes, fixed at construction so EntrySize can follow
    ''' edits.
    ''' </summary>
    Private _baseEntrySize As Integer
    Private _Format As FStringFormat

    Public Sub New(ByVal index As Integer, ByVal name As FNameEntry, ByVal profile As IPackageProfile, ByVal isNew As Boolean)
        MyBase.New(index, isNew)
        If name Is Nothing Then Throw New ArgumentNullException("name")
        Me._name = name

        ' The format is read before UpdateDataSize because the byte size depends on it.
        _Format = name.Name.Format
        _value = name.Name.Value
        _originalValue = name.Name.Value
        _lenght = _value.Length
        UpdateDataSize()
        ' For example, if the calculated size is 20 and a 5-character Unicode name gives DataSize
        ' 10, the base is 10, and later edits give 10 plus the new DataSize.
        _baseEntrySize = CInt(name.GetCalculatedLocalDataSize(profile)) - DataSize

    End Sub

    Public ReadOnly Property Format() As FStringFormat
        Get
            Return _Format
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            If Not value = _value Then
                _value = value
                ' Setting Length recomputes DataSize, which updates EntrySize.
                Length = value.Count
                IsDirty = True
                OnPropertyChanged("Value")
            End If
        End Set
    End Property

    Public Property Length() As Integer
        Get
            Return _lenght
        End Get
        Set(ByVal value As Integer)
            If value <> _lenght Then
                _lenght = value
                UpdateDataSize()
                OnPropertyChanged("Length")
            End If
        End Set
    End Property

    Public Property DataSize() As Integer
        Get
            Return _dataSize
        End Get
        Set(ByVal value As Integer)
            If value <> _dataSize Then
                _dataSize = value
                OnPropertyChanged("DataSize")
                ' EntrySize is derived from DataSize, so both notifications are raised together.
                OnPropertyChanged("EntrySize")
            End If
        End Set
    End Property

    Public ReadOnly Property Name() As FNameEntry
        Get
            Return _name
        End Get
    End Property

    Public Overrides ReadOnly Property EntrySize() As Integer
        Get
            Return _baseEntrySize + DataSize
        End Get
    End Property

    Public Function GetEntryUpdate() As TableEntryUpdate(Of FNameEntry)
        ' The current text is pushed into the entry before the update is built; IsDirty is left
        ' unchanged.
        _name.Update(_value)
        Return New TableEntryUpdate(Of FNameEntry)(Index, _name, IsNew)
    End Function

    Public Sub Replace(ByVal source As String, ByVal destination As String)
        ' Goes through the Value setter, so a changed row is marked dirty and its sizes are
        ' recomputed.
        Me.Value = _value.Replace(source, destination, True, System.Globalization.CultureInfo.InvariantCulture)
    End Sub

    Public Overrides Sub Save()
        If IsDirty Then
            ' Text is written to the underlying entry only when the row has edits.
            _name.Update(_value)
            IsDirty = False
        End If
    End Sub

    Protected Overrides Sub RestoreValue()
        ' Resets both the underlying entry and the shown text to the value captured at
        ' construction.
        _name.Update(_originalValue)
        Value = _originalValue
    End Sub

    Private Function UndoCommandCanExecute() As Boolean
        Return IsDirty
    End Function

    Private Sub UpdateDataSize()
        ' Unicode uses two bytes per character, so "abc" gives 6, and any other format gives 3.
        If Me.Format = FStringFormat.Unicode Then DataSize = Value.Length * 2 Else DataSize = Value.Length
    End Sub
End Class
End Namespace
