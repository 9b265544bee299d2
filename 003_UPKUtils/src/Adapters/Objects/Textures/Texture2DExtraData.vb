' Reads and writes the trailing section of a texture object that follows its mipmap data. The
' parts come in a fixed order: a block of unknown bytes whose size the profile sets, an optional
' texture file cache GUID, extra mipmap collections, and a raw tail that runs up to the object's
' end offset. ReadData and WriteData walk that same order. The size calculation must add up to
' what ReadData consumed, because a repeat read after loading skips ahead by exactly that amount.
' The end offset has to be current before reading, since it bounds both the mipmap check and the
' tail.
Imports System.IO
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.Debug
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
Public Class Texture2DExtraData
    Inherits FileDataBase

    Private ReadOnly _profile As IPackageProfile
    ''' <summary>
    ''' Inclusive offset of the object's last byte. GetRemainingObjectDataSize adds one to it to get
    ''' an exclusive end.
    ''' </summary>
    Private _objectEndOffset As Int64
    Private _extraMipmapCollections As ExtraMipmapCollections
    Private _unknownBytes_AfterMipmaps As Byte()
    Private _textureFileCacheGuid As FGuid
    Private _unknownExtraData As Byte() = {}
    ''' <summary>
    ''' Byte count of the raw tail captured by the last ReadData. GetCalculatedLocalDataSize adds it
    ''' unchanged, so the tail survives a write as-is.
    ''' </summary>
    Private _unknownExtraDataSize As Int64

    Public Sub New(profile As IPackageProfile, objectEndOffset As Int64)
        If profile Is Nothing Then Throw New ArgumentNullException("profile")
        _profile = profile
        _objectEndOffset = objectEndOffset
    End Sub

    Public ReadOnly Property HasTFCGuid As Boolean
        Get
            Return _profile.Texture2D.HasTFCguid
        End Get
    End Property

    Public ReadOnly Property TFCguid As String
        Get
            Return _textureFileCacheGuid?.ToString
        End Get
    End Property

    Public ReadOnly Property Mips As ExtraMipmapCollections
        Get
            Return _extraMipmapCollections
        End Get
    End Property

    Public ReadOnly Property ExtraDataSize As Int64
        Get
            Return _unknownExtraDataSize
        End Get
    End Property

    Public ReadOnly Property UnsupportedData As Byte()
        Get
            Return _unknownExtraData
        End Get
    End Property

    Public ReadOnly Property UsesTFC As Boolean
        Get
            If Not _extraMipmapCollections Is Nothing AndAlso _extraMipmapCollections.UsesTFC Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Call this when the object's extent changes. Otherwise the next read measures the leftover
    ''' bytes against a stale end.
    ''' </summary>
    Public Sub UpdateEndOffset(endOffset As Int64)
        _objectEndOffset = endOffset
    End Sub

    Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
        If Not _extraMipmapCollections Is Nothing Then
            Return _extraMipmapCollections.GetLocalOffsetRecords(profile)
        End If
        Return {}
    End Function

    ''' <summary>
    ''' Only the mipmap collections hold offsets here. Unlike ShiftLocalOffsets, this does not go
    ''' through the base class.
    ''' </summary>
    Public Sub UpdateLocalOffsets(increment As Int64, minOffset As Int64?, package As IPackageAdapter)

        If Not _extraMipmapCollections Is Nothing Then
            _extraMipmapCollections.UpdateLocalOffsets(increment, minOffset, package)
        End If
    End Sub

    Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
        MyBase.ShiftLocalOffsets(increment, profile)
        If Not _extraMipmapCollections Is Nothing Then
            _extraMipmapCollections.ShiftLocalOffsets(increment, profile)
        End If
    End Sub

    Public Sub Print()
        If Not _unknownExtraData Is Nothing AndAlso _unknownExtraData.Count > 0 Then
            HexPrint.Print(_unknownExtraData)
        End If
    End Sub


    ''' <summary>
    ''' Returns 0 until the object is loaded. After that it sums the parts in read order: the
    ''' profile's fixed unknown-byte count, the GUID when the profile has one, the mipmap
    ''' collections, and the captured tail length.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim length As Long = 0

        If IsLoaded Then
            length += profile.Texture2D.UnknownByteCount_AfterMipmaps
            If profile.Texture2D.HasTFCguid AndAlso Not _textureFileCacheGuid Is Nothing Then
                length += _textureFileCacheGuid.GetCalculatedLocalDataSize(profile)
            End If
            If Not _extraMipmapCollections Is Nothing Then
                length += _extraMipmapCollections.GetCalculatedLocalDataSize(profile)
            End If

            length += _unknownExtraDataSize
        End If

        Return length
    End Function

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ' Data is already loaded, so the reader is moved past it by the calculated size instead of
        ' being parsed again.
        If IsLoaded Then
            reader.Seek(GetCalculatedLocalDataSize(profile), SeekOrigin.Current)
            Return
        End If
        If (profile.Texture2D.UnknownByteCount_AfterMipmaps > 0) Then
            _unknownBytes_AfterMipmaps = reader.ReadBytes(profile.Texture2D.UnknownByteCount_AfterMipmaps)
        End If

        If profile.Texture2D.HasTFCguid Then
            If _textureFileCacheGuid Is Nothing Then _textureFileCacheGuid = New FGuid
            _textureFileCacheGuid.Read(reader, profile)
        End If

        'Has Data if it is not last Object

        If GetRemainingObjectDataSize(reader.Position) >= 32 Then
            If _extraMipmapCollections Is Nothing Then
                _extraMipmapCollections = New ExtraMipmapCollections(profile)
            End If
            _extraMipmapCollections.Enable()
        End If

        ' A collection created by an earlier read is read again even when fewer than 32 bytes now
        ' remain.
        If Not _extraMipmapCollections Is Nothing Then
            _extraMipmapCollections.Read(reader, profile)
        End If

        ' Whatever lies between the current position and the end offset is kept verbatim as the
        ' tail. Math.Max keeps this at zero or above when the reader has run past the end.
        _unknownExtraDataSize = GetRemainingObjectDataSize(reader.Position)
        If _unknownExtraDataSize > 0 Then
            _unknownExtraData = reader.ReadBytes(_unknownExtraDataSize)
        Else
            _unknownExtraData = {}
        End If
    End Sub

    ''' <summary>
    ''' Writes in the same order ReadData reads, so a read followed by a write gives back the same
    ''' layout.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If profile.Texture2D.UnknownByteCount_AfterMipmaps > 0 Then
            writer.WriteBytes(_unknownBytes_AfterMipmaps)
        End If

        If _profile.Texture2D.HasTFCguid Then
            _textureFileCacheGuid.Write(writer, profile)
        End If

        If Not _extraMipmapCollections Is Nothing Then
            _extraMipmapCollections.Write(writer, profile)
        End If

        If _unknownExtraData.Any Then
            writer.WriteBytes(_unknownExtraData)
        End If
    End Sub

    Private Function GetRemainingObjectDataSize(position As Int64) As Int64
        Return Math.Max(0, _objectEndOffset + 1 - position)

    End Function
End Class
End Namespace
