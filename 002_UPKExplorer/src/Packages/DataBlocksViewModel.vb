' Lists a package's data blocks as rows sorted by start offset and fills the holes between known
' blocks with rows named "Unknown data". DataBlocksViewModel.Initialize builds the list once. It
' makes one DataBlockViewModel per package data entry, then one per gap inside the span from the
' first uncompressed data block's start to the last one's end. Each DataBlockViewModel copies its
' range's offsets, a size text and the storage names at both ends, and disposing the list disposes
' every row.
Imports System.Collections.Generic
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.IO
Imports System.Linq

Namespace Packages
Public Class DataBlocksViewModel : Inherits ViewModelBase

    Private ReadOnly _package As IPackageAdapter

    Public Sub New(package As IPackageAdapter)
        If package Is Nothing Then Throw New ArgumentNullException("package")
        _package = package
    End Sub

#Region "Getter"

    ''' <summary>
    ''' Items stays Nothing until this runs, and later calls return at once because _isLoaded is
    ''' set, so rows are never rebuilt from the package.
    ''' </summary>
    Public Sub Initialize()
        If Not _isLoaded Then

            Dim items = New List(Of DataBlockViewModel)

            items.AddRange(_package.PackageData.Select(Function(x) new DataBlockViewModel(_package, x)))

            ' First and Last throw when the storage has no uncompressed data blocks; for example,
            ' a first block starting at 0 and a last block ending at 5000 give the area 0 to 5000.
            Dim packageArea = DataRange.FromOffsets(_package.PackageStorage.UncompressedDataBlocks.First.UncompressedDataRange.Offset, _package.PackageStorage.UncompressedDataBlocks.Last.UncompressedDataRange.EndOffset)
            ' Each range that GetGaps returns for the parts of the area the known blocks don't
            ' cover becomes an unknown row.
            For Each range In Offsets.GetGaps(packageArea, items.Select(Function(x) x.DataRange).ToArray)
                items.Add(new DataBlockViewModel(_package, range, "Unknown data"))
            Next

            ' Sorting after the gaps are appended puts the unknown rows between their neighbours
            ' instead of at the end.
            _Items = items.OrderBy(Function(x) x.StartOffset).ToArray
            _isLoaded = True
        End If
    End Sub

    Public ReadOnly Property Items As IEnumerable(Of DataBlockViewModel)
        Get
            Return _Items
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        If _Items IsNot Nothing Then
            ' ToList copies the rows so each one can be disposed before the field is cleared.
            _Items.ToList.ForEach(Sub(x) x.Dispose)
            _Items = Nothing
        End If

        MyBase.OnDispose()
    End Sub

#End Region

    Private _isLoaded As Boolean
    Private _Items As IEnumerable(Of DataBlockViewModel)
End Class

Public Class DataBlockViewModel : Inherits ViewModelBase

    ''' <summary>
    ''' Used for gap rows, which take their name from the caller rather than from package data.
    ''' </summary>
    Public Sub New(package As IPackageAdapter, dataRange As IDataRange, name As String)
        If dataRange Is Nothing Then Throw New ArgumentNullException("dataRange")

        _StartOffset = dataRange.Offset
        _EndOffset = dataRange.EndOffset
        ' The size becomes display text with a B suffix, so a size of 200 becomes "200B".
        _Size = $"{dataRange.Size}B"
        _DataRange = dataRange
        _Name = name
        ' Storage names are looked up for both the start and end offsets, so a row that crosses a
        ' storage boundary shows both names.
        _StorageStartName = package.GetStorageName(dataRange.Offset)
        _StorageEndName = package.GetStorageName(dataRange.EndOffset)
    End Sub

    ''' <summary>
    ''' Used for known blocks, where every value comes from the entry's uncompressed data range and
    ''' its name.
    ''' </summary>
    Public Sub New(package As IPackageAdapter, value As UPK.Utils.Packages.Info.IPackageDataInfo)
        If value Is Nothing Then Throw New ArgumentNullException("value")

        _StartOffset = value.UncompressedDataRange.Offset
        _EndOffset = value.UncompressedDataRange.EndOffset
        _Size = $"{value.UncompressedDataRange.Size}B"
        _DataRange = value.UncompressedDataRange
        _Name = value.Name
        _StorageStartName = package.GetStorageName(value.UncompressedDataRange.Offset)
        _StorageEndName = package.GetStorageName(value.UncompressedDataRange.EndOffset)
    End Sub

#Region "Getter"

    Public ReadOnly Property StartOffset As Long
        Get
            Return _StartOffset
        End Get
    End Property

    Public ReadOnly Property EndOffset As Long
        Get
            Return _EndOffset
        End Get
    End Property

    Public ReadOnly Property Size As String
        Get
            Return _Size
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property StorageStartName As String
        Get
            Return _StorageStartName
        End Get
    End Property

    Public ReadOnly Property StorageEndName As String
        Get
            Return _StorageEndName
        End Get
    End Property

    Public ReadOnly Property DataRange As IDataRange
        Get
            Return _DataRange
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        ' Only the range reference is released, and the copied offsets and strings can still be
        ' read.
        _DataRange = Nothing

        MyBase.OnDispose()
    End Sub

#End Region

    Private _StartOffset As long
    Private _EndOffset As long
    Private _Size As String
    Private _Name As String
    Private _StorageStartName As String
    Private _StorageEndName As String
    Private _DataRange As IDataRange
End Class
End Namespace
