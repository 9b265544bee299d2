' Holds the extra block that Midway-engine profiles place inside the summary header: a tag, a
' version and up to three optional fields chosen by the profile's Midway settings. Whether the
' first optional integer exists also depends on the version just read, so the version has to be
' read before it. Reading, writing and size calculation apply the same tests in the same order.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public Class FPackageFileSummaryHeaderMidway
    Inherits FileDataBase

    Private _tag As Int32
    Private _version As Int32
    Private _unknownInt32 As Int32
    Private _unknownInt32_2 As Int32
    Private _unknownGuid As FGuid

    Public ReadOnly Property Version As Integer
        Get
            Return _version
        End Get
    End Property

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim runningSize As Long = 0

        runningSize += 4 ' _tag
        runningSize += 4 ' _version
        ' Example: with a minimum version of 3, a stored version of 2 counts 8 bytes so far, while
        ' version 3 counts 12.
        If profile.Summary.Midway.HasUnknownInt32 AndAlso _version >= profile.Summary.Midway.UnknownInt32MinVersion Then runningSize += 4
        If profile.Summary.Midway.HasUnknownInt32_2 Then runningSize += 4
        ' The GUID is counted only when it was created by a read.
        If profile.Summary.Midway.HasUnknownGuid AndAlso Not _unknownGuid Is Nothing Then runningSize += _unknownGuid.GetCalculatedLocalDataSize(profile)

        Return runningSize
    End Function

    Public Sub Print(profile As IPackageProfile)
        If profile.Summary.Midway.HasUnknownInt32 Then
            Dim currentVersion As Int32 = _version
            If currentVersion >= profile.Summary.Midway.UnknownInt32MinVersion Then

            End If
        End If

        If profile.Summary.Midway.HasUnknownInt32_2 Then

        End If

        If profile.Summary.Midway.HasUnknownGuid Then

        End If
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        If Not profile.Summary.Midway.IsSupported Then Throw New NotSupportedException(profile.Summary.Midway.UnsupportedProfileMessage)

        _tag = reader.ReadInt32()
        ' The version is needed right below to decide whether the optional integer follows.
        _version = reader.ReadInt32()
        If profile.Summary.Midway.HasUnknownInt32 Then
            If _version >= profile.Summary.Midway.UnknownInt32MinVersion Then _unknownInt32 = reader.ReadInt32()
        End If
        If profile.Summary.Midway.HasUnknownInt32_2 Then _unknownInt32_2 = reader.ReadInt32()
        If profile.Summary.Midway.HasUnknownGuid Then
            _unknownGuid = New FGuid()
            _unknownGuid.Read(reader, profile)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same version test as ReadData, so a round trip keeps the same byte count and
    ''' order.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If Not profile.Summary.Midway.IsSupported Then Throw New NotSupportedException(profile.Summary.Midway.UnsupportedProfileMessage)

        writer.WriteInt32(_tag)
        writer.WriteInt32(_version)
        If profile.Summary.Midway.HasUnknownInt32 AndAlso _version >= profile.Summary.Midway.UnknownInt32MinVersion Then writer.WriteInt32(_unknownInt32)
        If profile.Summary.Midway.HasUnknownInt32_2 Then writer.WriteInt32(_unknownInt32_2)
        If profile.Summary.Midway.HasUnknownGuid Then _unknownGuid.Write(writer, profile)
    End Sub

End Class
End Namespace
