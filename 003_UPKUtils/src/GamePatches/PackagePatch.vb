Imports System.IO
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace GamePatches
''' <summary>
''' Package patch.
''' </summary>
Public Class PackagePatch

    Private ReadOnly _filePath As String
    Private _fileVersion As Integer
    Private _names As TableUpdate(Of FNameEntry)
    Private _objectImports As TableUpdate(Of FObjectImport)
    Private _objectExports As TableUpdate(Of FObjectExport)
    Private _objectUpdates As IEnumerable(Of ObjectUpdate) = {}

    ''' <summary>
    ''' This version is written only by the full constructor. Read accepts whatever version the file
    ''' holds without checking it.
    ''' </summary>
    Private Shared ReadOnly _latestVersion As Integer = 1

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PackagePatch" /> class.
    ''' </summary>
    ''' <param name="filePath">The file path.</param>
    ''' <exception cref="System.ArgumentNullException">filePath</exception>
    Public Sub New(ByVal filePath As String)
        ' An empty path is rejected with an ArgumentNullException as well, not an
        ' ArgumentException.
        If String.IsNullOrEmpty(filePath) Then
            Throw New ArgumentNullException(NameOf(filePath))
        End If

        _filePath = filePath
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PackagePatch" /> class.
    ''' </summary>
    ''' <param name="filePath">The file path.</param>
    ''' <param name="names">The name table updates.</param>
    ''' <param name="objectImports">The object import table updates.</param>
    ''' <param name="objectExports">The object export table updates.</param>
    ''' <param name="objectUpdates">The object updates.</param>
    ''' <exception cref="System.ArgumentNullException">
    ''' filePath
    ''' or
    ''' names
    ''' or
    ''' objectImports
    ''' or
    ''' objectExports
    ''' or
    ''' objectUpdates
    ''' </exception>
    Public Sub New(ByVal filePath As String, ByVal names As TableUpdate(Of FNameEntry), ByVal objectImports As TableUpdate(Of FObjectImport), ByVal objectExports As TableUpdate(Of FObjectExport), ByVal objectUpdates As IEnumerable(Of ObjectUpdate))
        If String.IsNullOrEmpty(filePath) Then
            Throw New ArgumentNullException(NameOf(filePath))
        End If
        If names Is Nothing Then
            Throw New ArgumentNullException(NameOf(names))
        End If
        If objectImports Is Nothing Then
            Throw New ArgumentNullException(NameOf(objectImports))
        End If
        If objectExports Is Nothing Then
            Throw New ArgumentNullException(NameOf(objectExports))
        End If
        If objectUpdates Is Nothing Then
            Throw New ArgumentNullException(NameOf(objectUpdates))
        End If

        ' The path-only constructor leaves the version at 0 until Read fills it in.
        _fileVersion = _latestVersion
        _filePath = filePath
        _names = names
        _objectImports = objectImports
        _objectExports = objectExports
        _objectUpdates = objectUpdates
    End Sub

    ''' <summary>
    ''' Gets the name table updates.
    ''' </summary>
    Public ReadOnly Property Names As TableUpdate(Of FNameEntry)
        Get
            Return _names
        End Get
    End Property

    ''' <summary>
    ''' Gets the object import table updates.
    ''' </summary>
    Public ReadOnly Property ObjectImports As TableUpdate(Of FObjectImport)
        Get
            Return _objectImports
        End Get
    End Property

    ''' <summary>
    ''' Gets the object export table updates.
    ''' </summary>
    Public ReadOnly Property ObjectExports As TableUpdate(Of FObjectExport)
        Get
            Return _objectExports
        End Get
    End Property

    ''' <summary>
    ''' Gets the object updates.
    ''' </summary>
    Public ReadOnly Property ObjectUpdates As IEnumerable(Of ObjectUpdate)
        Get
            Return _objectUpdates
        End Get
    End Property

    ''' <summary>
    ''' Reads the patch file.
    ''' </summary>
    ''' <param name="profile">The package profile.</param>
    Public Sub Read(profile As IPackageProfile)
        ' The file layout is: the version, the name, import and export table updates, then an
        ' Int32 count and the object updates, all little-endian. Write must keep the same order.
        Using reader As New UUncompressedBinaryReader(New FileInfo(_filePath), 0, Endianness.LittleEndian)
            ' Read file version
            _fileVersion = reader.ReadInt32()

            ' Read names
            _names = New TableUpdate(Of FNameEntry)()
            _names.Read(reader, profile)

            ' Positions measured while reading belong to the patch file, so they are cleared on
            ' each entry.
            _names.Entries.ToList().ForEach(Sub(x) x.ClearPositions())

            ' Read object imports
            _objectImports = New TableUpdate(Of FObjectImport)()
            _objectImports.Read(reader, profile)

            _objectImports.Entries.ToList().ForEach(Sub(x) x.ClearPositions())

            ' Read object exports
            _objectExports = New TableUpdate(Of FObjectExport)()
            _objectExports.Read(reader, profile)

            _objectExports.Entries.ToList().ForEach(Sub(x) x.ClearPositions())

            ' Read object updates
            Dim count As Integer = reader.ReadInt32()
            _objectUpdates = New ObjectUpdate() {}
            ' A count of zero or less reads no updates.
            For i As Integer = 0 To count - 1
                Dim objectUpdate As New ObjectUpdate()
                objectUpdate.Read(reader, profile)
                ' The list is materialized as an array so that Write indexes a fixed collection.
                _objectUpdates = _objectUpdates.Append(objectUpdate).ToArray()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes the patch file.
    ''' </summary>
    ''' <param name="profile">The package profile.</param>
    Public Sub Write(profile As IPackageProfile)
        ' FileMode.Create truncates any existing file. The tables must have been set by the full
        ' constructor or by Read. After only the path constructor, _names is Nothing and writing
        ' fails.
        Using stream As New FileStream(_filePath, FileMode.Create)
            Using writer As New UUncompressedBinaryWriter(stream, DataRange.FromSize(0, 0), Endianness.LittleEndian)
                ' Write file version
                writer.WriteInt32(_fileVersion)

                ' Write names
                _names.Write(writer, profile)

                ' Write object imports
                _objectImports.Write(writer, profile)

                ' Write object exports
                _objectExports.Write(writer, profile)

                ' Write object updates
                writer.WriteInt32(_objectUpdates.Count)
                For i As Integer = 0 To _objectUpdates.Count - 1
                    _objectUpdates(i).Write(writer, profile)
                Next
            End Using
        End Using
    End Sub

End Class
End Namespace
