' Reads and writes the part of a package summary header that follows the licensee version, with
' each optional piece switched on or off by the profile's header and Midway settings. ReadData,
' WriteData and GetCalculatedLocalDataSize walk the same fields in the same order under the same
' conditions, so a change to one must be made in all three or sizes and byte layout drift apart.
' ReadData records where the header size integer sits in the stream, so UpdateSize can later patch
' that value in place. Whether the integer after the package flags exists depends on the flags
' read just before it.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public Class FPackageFileSummaryHeader
    Inherits FileDataBase

    ''' <summary>
    ''' Raw bytes are kept so WriteData can emit them back unchanged; the field stays Nothing when
    ''' the profile's count is zero.
    ''' </summary>
    Private _unknownBytes_AfterLicenseeVersion As Byte()
    Private _headerSize As Integer
    Private _unknownBytes_AfterHeaderSize As Byte()
    Private _midwayHeader As FPackageFileSummaryHeaderMidway
    Private _packageGroup As FString
    Private _packageFlags As Int32
    Private _unknownInt32_AfterPackageFlags As Int32
    ''' <summary>
    ''' Stream position of the header size integer, captured in ReadData. UpdateSize writes at this
    ''' offset, so it only points at the right place after a read with HasHeaderSize set.
    ''' </summary>
    Private _headerSizeOffset As Long

    Public ReadOnly Property HeaderSize As Integer
        Get
            Return _headerSize
        End Get
    End Property
    Public ReadOnly Property PackageFlags As Integer
        Get
            Return _packageFlags
        End Get
    End Property
    Public ReadOnly Property Midway As FPackageFileSummaryHeaderMidway
        Get
            Return _midwayHeader
        End Get
    End Property

    ''' <summary>
    ''' Sums the bytes this header occupies under the profile, following the field order and
    ''' conditions of ReadData. Example: 8 unknown bytes, a header size, no trailing bytes, no
    ''' Midway or group, and the conditional integer present gives 8 + 4 + 0 + 4 + 4 = 20.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim runningSize As Long = 0

        runningSize += profile.Summary.Header.UnknownByteCount_AfterLicenseeVersion
        If profile.Summary.Header.HasHeaderSize Then runningSize += 4
        runningSize += profile.Summary.Header.UnknownByteCount_AfterHeaderSize
        ' Nested parts add to the size only once they exist; an instance that has not been read
        ' contributes nothing for them.
        If profile.Summary.Midway.IsMidwayEngine AndAlso Not _midwayHeader Is Nothing Then runningSize += _midwayHeader.GetCalculatedLocalDataSize(profile)
        If profile.Summary.Header.HasPackageGroup AndAlso Not _packageGroup Is Nothing Then runningSize += _packageGroup.GetCalculatedLocalDataSize(profile)

        ' The package flags integer is always present.
        runningSize += 4
        If profile.Summary.Header.HasUnknownInt32_AfterPackageFlags Then
            ' A mask of zero makes the trailing integer unconditional; otherwise it exists only
            ' when the flags share a bit with the mask. For example, mask 8 with flags 0x0C
            ' includes it, and flags 0x04 does not.
            If profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (_packageFlags And profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0 Then
                runningSize += 4
            End If
        End If

        Return runningSize
    End Function

    ''' <summary>
    ''' Adds increment to the stored header size and overwrites the four bytes at _headerSizeOffset
    ''' in the package data, keeping the value in memory and in the data equal. For example, 1000
    ''' with an increment of 24 becomes 1024. Profiles without a header size are left untouched.
    ''' </summary>
    Public Sub UpdateSize(package As UPKPackage, increment As Long, profile As IPackageProfile)
        If profile.Summary.Header.HasHeaderSize Then
            _headerSize += CInt(increment)
            Using writer As IUBinaryWriter = package.CreateDataWriter(_headerSizeOffset)
                writer.WriteInt32(_headerSize)
            End Using
        End If
    End Sub

    Public Sub Print(profile As IPackageProfile)
        Dim afterLicenseeVersionCount = profile.Summary.Header.UnknownByteCount_AfterLicenseeVersion
        Dim hasHeaderSize = profile.Summary.Header.HasHeaderSize
        Dim afterHeaderSizeCount = profile.Summary.Header.UnknownByteCount_AfterHeaderSize
        If profile.Summary.Midway.IsMidwayEngine Then _midwayHeader.Print(profile)
        Dim hasPackageGroup = profile.Summary.Header.HasPackageGroup
        If profile.Summary.Header.HasUnknownInt32_AfterPackageFlags Then
            If profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (_packageFlags And profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0 Then
            End If
        End If
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ' The profile is checked before any bytes are consumed, so an unsupported profile leaves
        ' the reader where it was.
        If Not profile.Summary.Header.IsSupported Then Throw New NotSupportedException(profile.Summary.Header.UnsupportedProfileMessage)
        If profile.Summary.Header.UnknownByteCount_AfterLicenseeVersion > 0 Then _unknownBytes_AfterLicenseeVersion = reader.ReadBytes(profile.Summary.Header.UnknownByteCount_AfterLicenseeVersion)
        If profile.Summary.Header.HasHeaderSize Then
            ' The position is taken before the read, so it points at the integer itself.
            _headerSizeOffset = reader.Position
            _headerSize = reader.ReadInt32()
        End If
        If profile.Summary.Header.UnknownByteCount_AfterHeaderSize > 0 Then _unknownBytes_AfterHeaderSize = reader.ReadBytes(profile.Summary.Header.UnknownByteCount_AfterHeaderSize)
        If profile.Summary.Midway.IsMidwayEngine Then
            _midwayHeader = New FPackageFileSummaryHeaderMidway
            _midwayHeader.Read(reader, profile)
        End If
        If profile.Summary.Header.HasPackageGroup Then
            _packageGroup = New FString
            _packageGroup.Read(reader, profile)
        End If

        ' The flags must be read before the next step because they decide whether the trailing
        ' integer is present.
        _packageFlags = reader.ReadInt32()
        If profile.Summary.Header.HasUnknownInt32_AfterPackageFlags Then
            If profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (_packageFlags And profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0 Then
                _unknownInt32_AfterPackageFlags = reader.ReadInt32()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Emits the fields in the order ReadData consumes them, using the values captured there. A
    ''' read followed by a write with the same profile therefore reproduces the same layout.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If Not profile.Summary.Header.IsSupported Then Throw New NotSupportedException(profile.Summary.Header.UnsupportedProfileMessage)
        If profile.Summary.Header.UnknownByteCount_AfterLicenseeVersion > 0 Then writer.WriteBytes(_unknownBytes_AfterLicenseeVersion)
        If profile.Summary.Header.HasHeaderSize Then writer.WriteInt32(_headerSize)
        If profile.Summary.Header.UnknownByteCount_AfterHeaderSize > 0 Then writer.WriteBytes(_unknownBytes_AfterHeaderSize)
        If profile.Summary.Midway.IsMidwayEngine Then _midwayHeader.Write(writer, profile)
        If profile.Summary.Header.HasPackageGroup Then _packageGroup.Write(writer, profile)
        writer.WriteInt32(_packageFlags)
        If profile.Summary.Header.HasUnknownInt32_AfterPackageFlags Then
            If profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = 0UI OrElse (_packageFlags And profile.Summary.Header.HasUnknownInt32_AfterPackageFlagsIfPackageFlag) <> 0 Then
                writer.WriteInt32(_unknownInt32_AfterPackageFlags)
            End If
        End If
    End Sub

End Class
End Namespace
