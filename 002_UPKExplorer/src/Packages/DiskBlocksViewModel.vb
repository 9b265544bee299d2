' Builds a sorted map of every byte range in a package file for display. The map covers each
' sub-package's data blocks, the gaps that GetGaps reports inside each sub-package's disk range,
' and the parts of the file that lie outside all of these. Initialize does this work once and
' caches the rows in Items. Disposing the view model disposes every row. DiskBlockViewModel holds
' one row: block rows also carry uncompressed offsets and size as text, while gap rows carry only
' disk offsets.
Imports System.Collections.Generic
Imports System.Linq
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO

Namespace Packages
Public Class DiskBlocksViewModel
    Inherits ViewModelBase

    Private ReadOnly _package As IPackageAdapter
    ''' <summary>
    ''' Set once Initialize has filled Items, so any later call to Initialize does nothing.
    ''' </summary>
    Private _isLoaded As Boolean

    Public Sub New(package As IPackageAdapter)
        ArgumentNullException.ThrowIfNull(package, NameOf(package))

        _package = package
    End Sub

    ''' <summary>
    ''' Items stays Nothing until this method runs.
    ''' </summary>
    Public Sub Initialize()
        Dim items As List(Of DiskBlockViewModel)
        Dim exceptedRanges As IDataRange()
        Dim gaps As IEnumerable(Of IDataRange)
        If Not _isLoaded Then
            items = New List(Of DiskBlockViewModel)()
            For Each subPackage In _package.PackageStorage.UncompressedDataBlocks
                items.AddRange(subPackage.DataBlocks.Select(Function(x) New DiskBlockViewModel(x)).ToArray())
                ' Gaps inside a sub-package are labelled with its storage name and are not marked
                ' unknown.
                Dim extraGaps = subPackage.DiskDataRange.GetGaps(subPackage.DataBlocks.Select(Function(x) x.DiskDataRange))
                For Each gap In extraGaps
                    items.Add(New DiskBlockViewModel(gap, subPackage.StorageName, False))
                Next
            Next
            ' These ranges are collected after the inner gaps were added, so the file-wide pass
            ' below reports only bytes outside every block and every inner gap.
            exceptedRanges = items.Select(Function(x) x.DiskRange).ToArray()
            ' The whole file is treated as one range, from offset 0 up to the file's length on
            ' disk.
            gaps = DataRange.FromSize(0, _package.FileInfo.Length).GetGaps(exceptedRanges)
            For Each value In gaps
                items.Add(New DiskBlockViewModel(value, "Unknown disk data range", True))
            Next
            ' Sorting by disk start offset lays the rows out in file order; ToArray fixes that
            ' order as a snapshot.
            _Items = items.OrderBy(Function(x) x.DiskStartOffset).ToArray()
            _isLoaded = True
        End If
    End Sub

    Private _Items As IEnumerable(Of DiskBlockViewModel)
    Public ReadOnly Property Items As IEnumerable(Of DiskBlockViewModel)
        Get
            Return _Items
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        If Items IsNot Nothing Then
            ' The sequence is copied to a list before each row is disposed, and then the reference
            ' is dropped.
            Items.ToList().ForEach(Sub(x) x.Dispose())
            _Items = Nothing
        End If
        MyBase.OnDispose()
    End Sub

End Class

Public Class DiskBlockViewModel
    Inherits ViewModelBase

    Private ReadOnly _DiskStartOffset As Long
    Private ReadOnly _DiskEndOffset As Long
    Private ReadOnly _DiskSize As Long
    Private ReadOnly _StartOffset As String
    Private ReadOnly _EndOffset As String
    Private ReadOnly _Size As String
    Private ReadOnly _Storage As String
    Private ReadOnly _IsBetweenBlocks As Boolean
    Private ReadOnly _IsUnknown As Boolean

    Private _DiskRange As IDataRange

    ''' <summary>
    ''' Gap constructor: StartOffset, EndOffset and Size stay Nothing, and the row is always flagged
    ''' as lying between blocks.
    ''' </summary>
    Public Sub New(value As IDataRange, storage As String, isUnknown As Boolean)
        ArgumentNullException.ThrowIfNull(value, NameOf(value))

        _DiskStartOffset = value.Offset
        _DiskEndOffset = value.EndOffset
        _DiskSize = value.Size
        _DiskRange = value
        _Storage = storage
        _IsBetweenBlocks = True
        _IsUnknown = isUnknown
    End Sub

    ''' <summary>
    ''' Block constructor: IsBetweenBlocks and IsUnknown keep their default of False. The
    ''' uncompressed size gets a "B" suffix, so 65536 is shown as "65536B".
    ''' </summary>
    Public Sub New(value As IUncompressedData)
        ArgumentNullException.ThrowIfNull(value, NameOf(value))

        _DiskStartOffset = value.DiskDataRange.Offset
        _DiskEndOffset = value.DiskDataRange.EndOffset
        _DiskSize = value.DiskDataRange.Size
        _DiskRange = value.DiskDataRange
        _StartOffset = value.UncompressedDataRange.Offset.ToString()
        _EndOffset = value.UncompressedDataRange.EndOffset.ToString()
        _Size = $"{value.UncompressedDataRange.Size.ToString()}B"
        ' The compression flag is added in parentheses only when it differs from its type's
        ' default value, as in "Name (Flag)".
        If value.CompressionFlag = Nothing Then
            _Storage = value.StorageName
        Else
            _Storage = $"{value.StorageName} ({value.CompressionFlag})"
        End If
    End Sub

    Public ReadOnly Property DiskStartOffset As Long
        Get
            Return _DiskStartOffset
        End Get
    End Property

    Public ReadOnly Property DiskEndOffset As Long
        Get
            Return _DiskEndOffset
        End Get
    End Property

    Public ReadOnly Property DiskSize As Long
        Get
            Return _DiskSize
        End Get
    End Property

    Public ReadOnly Property StartOffset As String
        Get
            Return _StartOffset
        End Get
    End Property

    Public ReadOnly Property EndOffset As String
        Get
            Return _EndOffset
        End Get
    End Property

    Public ReadOnly Property Size As String
        Get
            Return _Size
        End Get
    End Property

    Public ReadOnly Property Storage As String
        Get
            Return _Storage
        End Get
    End Property

    Public ReadOnly Property IsBetweenBlocks As Boolean
        Get
            Return _IsBetweenBlocks
        End Get
    End Property

    Public ReadOnly Property IsUnknown As Boolean
        Get
            Return _IsUnknown
        End Get
    End Property

    Public ReadOnly Property DiskRange As IDataRange
        Get
            Return _DiskRange
        End Get
    End Property

    ''' <summary>
    ''' Drops the range reference when the row is disposed.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        _DiskRange = Nothing
        MyBase.OnDispose()
    End Sub
End Class
End Namespace
