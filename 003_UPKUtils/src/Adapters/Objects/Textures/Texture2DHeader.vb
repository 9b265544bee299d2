' Reads and writes the leading section of a texture object: up to two source-art bulk-data blocks,
' a source file path, a fixed block of unknown bytes and a counted Int32 array, each present only
' when the profile says so. Reading works in one of two modes. The header-only mode is used by the
' base ReadData and the plain Read override; it reads the bulk-data headers and skips over the raw
' bytes and array values. The loadData mode keeps all of them and sets _isDataLoaded. Writing
' replays the fields in read order, so the byte block and array must have been filled by a
' loadData read first.
Imports System.IO
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
Public Class Texture2DHeader
    Inherits FileDataBase

    Private ReadOnly _profile As IPackageProfile
    ''' <summary>
    ''' Set only by a read with loadData True. ClearData resets it, and MustLoad checks it before a
    ''' repeat full read.
    ''' </summary>
    Private _isDataLoaded As Boolean
    Private _sourceArt As FByteBulkData
    Private _sourceArt2 As FByteBulkData
    Private _sourceFilePath As FString
    Private _unknownBytes_AfterSourceArt As Byte()
    ''' <summary>
    ''' The array count is read in both modes. This lets the size calculation and header-only
    ''' skipping work even when the values were never kept.
    ''' </summary>
    Public Property _unknownIntArrayCount As Integer
    Public Property _unknownIntArray As List(Of Integer)

    Public Sub New(profile As IPackageProfile)
        If profile Is Nothing Then Throw New ArgumentNullException("profile")
        _profile = profile
    End Sub
    Public ReadOnly Property HasSourceArt As Boolean
        Get
            Return _profile.Texture2D.HasSourceArt
        End Get
    End Property

    Public ReadOnly Property SourceArtLocalDataSize As Long
        Get
            If _sourceArt Is Nothing Then Return 0
            Return _sourceArt.LocalDataOnDiskSize
        End Get
    End Property

    Public ReadOnly Property SourceFilePath As String
        Get
            Return _sourceFilePath?.ToString()
        End Get
    End Property

    Public ReadOnly Property HasSourceFilePath As Boolean
        Get
            Return _profile.Texture2D.HasSourceFilePath
        End Get
    End Property

    Public ReadOnly Property UsesTFC As Boolean
        Get
            If Not _sourceArt Is Nothing AndAlso _sourceArt.UsesTFC Then Return True
            If Not _sourceArt2 Is Nothing AndAlso _sourceArt2.UsesTFC Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Collects offset records from each source-art block that the profile enables and that has
    ''' been read. Returns an empty list when neither applies.
    ''' </summary>
    Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
        Dim list As New List(Of ILocalOffsetRecord)
        If _profile.Texture2D.HasSourceArt AndAlso Not _sourceArt Is Nothing Then
            list.AddRange(_sourceArt.GetLocalOffsetRecords(profile))
        End If
        If _profile.Texture2D.HasSourceArt2 AndAlso Not _sourceArt2 Is Nothing Then
            list.AddRange(_sourceArt2.GetLocalOffsetRecords(profile))
        End If
        Return list
    End Function
    Public Sub UpdateLocalOffsets(increment As Int64, minOffset As Int64?, package As IPackageAdapter)
        If _profile.Texture2D.HasSourceArt AndAlso Not _sourceArt Is Nothing Then
            _sourceArt.UpdateLocalDataOffsets(increment, minOffset, package)
        End If
        If _profile.Texture2D.HasSourceArt2 AndAlso Not _sourceArt2 Is Nothing Then
            _sourceArt2.UpdateLocalDataOffsets(increment, minOffset, package)
        End If
    End Sub

    Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
        If _profile.Texture2D.HasSourceArt AndAlso Not _sourceArt Is Nothing Then
            _sourceArt.ShiftLocalOffsets(increment, profile)
        End If
        If _profile.Texture2D.HasSourceArt2 AndAlso Not _sourceArt2 Is Nothing Then
            _sourceArt2.ShiftLocalOffsets(increment, profile)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 until the object is loaded. The integer array counts as a 4-byte count plus 4
    ''' bytes per element, so a count of 3 adds 16 bytes.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim length As Long = 0
        If IsLoaded Then
            If profile.Texture2D.HasSourceArt AndAlso Not _sourceArt Is Nothing Then
                length += _sourceArt.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Texture2D.HasSourceArt2 AndAlso Not _sourceArt2 Is Nothing Then
                length += _sourceArt2.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Texture2D.HasSourceFilePath AndAlso Not _sourceFilePath Is Nothing Then
                length += _sourceFilePath.GetCalculatedLocalDataSize(profile)
            End If

            length += profile.Texture2D.UnknownByteCount_AfterSourceArt

            If profile.Texture2D.HasUnknownIntArrayBeforeMipmaps Then
                length += 4
                length += _unknownIntArrayCount * 4
            End If


        End If

        Return length
    End Function

    Public Overloads Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
        Read(reader, False, profile)
    End Sub

    ''' <summary>
    ''' Records the start position so that EndRead receives the exact span this call consumed,
    ''' whichever mode it used.
    ''' </summary>
    Public Overloads Sub Read(reader As IUBinaryReader, loadData As Boolean, profile As IPackageProfile)
        Dim start = reader.Position
        ReadWithLoadMode(reader, loadData, profile)
        EndRead(start, reader.Position, profile)
    End Sub

    Public Overrides Sub ClearData()
        MyBase.ClearData()
        _isDataLoaded = False
    End Sub

    ''' <summary>
    ''' Each block that the profile enables is written without a null check. The source art, path,
    ''' byte block and array must therefore already be populated.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If (profile.Texture2D.HasSourceArt) Then
            _sourceArt.Write(writer, profile)
        End If
        If profile.Texture2D.HasSourceArt2 Then
            _sourceArt2.Write(writer, profile)
        End If

        If (profile.Texture2D.HasSourceFilePath) Then
            _sourceFilePath.Write(writer, profile)
        End If

        If (profile.Texture2D.UnknownByteCount_AfterSourceArt > 0) Then
            writer.WriteBytes(Me._unknownBytes_AfterSourceArt)
        End If
        If profile.Texture2D.HasUnknownIntArrayBeforeMipmaps Then
            writer.WriteInt32(_unknownIntArrayCount)
            For i = 0 To _unknownIntArrayCount - 1
                writer.WriteInt32(_unknownIntArray(i))
            Next
        End If
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ReadWithLoadMode(reader, False, profile)
    End Sub

    Private Sub ReadWithLoadMode(reader As IUBinaryReader, loadData As Boolean, profile As IPackageProfile)
        ' When the requested mode has already been satisfied, the reader skips the calculated size
        ' instead of parsing the data again.
        If MustLoad(loadData) Then
            reader.Seek(GetCalculatedLocalDataSize(profile), SeekOrigin.Current)
            Return
        End If
        If profile.Texture2D.HasSourceArt Then
            ' The load mode passed to the bulk data follows loadData. Header-only mode leaves the
            ' local payload unread.
            Dim loadMode = FByteBulkDataLoadMode.HeaderOnly
            If loadData Then loadMode = FByteBulkDataLoadMode.HeaderWithLocalData
            If _sourceArt Is Nothing Then _sourceArt = New FByteBulkData
            _sourceArt.Read(reader, profile, loadMode)
        End If
        If profile.Texture2D.HasSourceArt2 Then
            Dim loadMode = FByteBulkDataLoadMode.HeaderOnly
            If loadData Then loadMode = FByteBulkDataLoadMode.HeaderWithLocalData
            If _sourceArt2 Is Nothing Then _sourceArt2 = New FByteBulkData
            _sourceArt2.Read(reader, profile, loadMode)
        End If

        If profile.Texture2D.HasSourceFilePath Then
            If _sourceFilePath Is Nothing Then _sourceFilePath = New FString
            _sourceFilePath.Read(reader, loadData)
        End If

        If profile.Texture2D.UnknownByteCount_AfterSourceArt > 0 Then
            If loadData Then
                _unknownBytes_AfterSourceArt = reader.ReadBytes(profile.Texture2D.UnknownByteCount_AfterSourceArt)
            Else
                ' In header-only mode these bytes are stepped over, and
                ' _unknownBytes_AfterSourceArt keeps its earlier value.
                reader.Seek(profile.Texture2D.UnknownByteCount_AfterSourceArt, SeekOrigin.Current)
            End If
        End If

        If profile.Texture2D.HasUnknownIntArrayBeforeMipmaps Then
            _unknownIntArrayCount = reader.ReadInt32(IODataType.Any)
            If loadData Then
                _unknownIntArray = New List(Of Integer)
                For i = 0 To _unknownIntArrayCount - 1
                    _unknownIntArray.Add(reader.ReadInt32(IODataType.Any))
                Next
            Else
                ' Skips the array values using the count just read. For example, a count of 5
                ' moves the reader forward 20 bytes.
                reader.Seek(_unknownIntArrayCount * 4, SeekOrigin.Current)
            End If
        End If
        If loadData Then
            _isDataLoaded = True
        End If


    End Sub

    ''' <summary>
    ''' For a header-only request this reports the general loaded flag. For a loadData request it
    ''' reports only whether a full load has already happened, so a header-only load still allows a
    ''' later full read.
    ''' </summary>
    Private Function MustLoad(loadData As Boolean) As Boolean
        If Not loadData Then Return IsLoaded
        Return _isDataLoaded
    End Function

End Class
End Namespace
