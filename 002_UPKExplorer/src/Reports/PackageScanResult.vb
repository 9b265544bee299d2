' Turns one scanned package file into display fields: a game folder name, the package path
' relative to that folder, a version string, a compression label, and the parsing status and
' message. The game folder is the direct child of the scanned folder that contains the file. It is
' found by walking up from the file's folder. A file sitting directly in the scanned folder uses
' the scanned folder itself.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

Namespace Reports
Public Class PackageScanResult
    Private _Game As String
    Private _Package As String
    Private _Version As String
    Private _Compression As String
    Private _Status As ParsingStatus
    Private _Message As String

    Public Sub New(file As IO.FileInfo,
                   scannedFolder As IO.DirectoryInfo,
                   signature As PackageId,
                   compression As CompressionFlag?,
                   isFullyCompressed As Boolean?,
                   status As ParsingStatus,
                   message As String)
        'Init
        Dim gameFolder As DirectoryInfo = Nothing
        ' Example: scanning C:\Games with the file C:\Games\GameA\Content\x.upk walks up to
        ' C:\Games\GameA, so Game is GameA.
        If file.Directory.FullName <> scannedFolder.FullName Then
            'Parse path tree to get the game folder
            gameFolder = FindChildFolder(scannedFolder, file.Directory, scannedFolder)
        End If
        'If the game folder is unknown, this means that the file folder is the root
        If gameFolder Is Nothing Then gameFolder = scannedFolder
        _Game = gameFolder.Name
        _Package = PackageFolder.GetPackageRelativePathName(gameFolder, file)
        If signature Is Nothing Then
            _Version = ""
        Else
            ' With file version 868 and licensee version 0 this gives v868.0. Without a signature
            ' the version stays empty.
            _Version = $"v{signature.FileVersion}.{signature.LicenseeVersion}"
        End If
        ' Without a compression flag, Compression stays Nothing. The Full suffix is added only
        ' when isFullyCompressed is True.
        If compression IsNot Nothing Then
            _Compression = compression.ToString
            If isFullyCompressed IsNot Nothing AndAlso isFullyCompressed Then
                _Compression = Compression & " (Full)"
            End If
        End If

        _Status = status
        _Message = message
    End Sub
    Public ReadOnly Property Game As String
        Get
            Return _Game
        End Get
    End Property
    Public ReadOnly Property Package As String
        Get
            Return _Package
        End Get
    End Property
    Public ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    Public ReadOnly Property Compression As String
        Get
            Return _Compression
        End Get
    End Property
    Public ReadOnly Property Status As ParsingStatus
        Get
            Return _Status
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property
    Private Function FindChildFolder(rootDir As DirectoryInfo, childDir As DirectoryInfo, prevDir As DirectoryInfo) As DirectoryInfo
        ' Returns the folder visited just before reaching the root, which is the root's direct
        ' child. childDir must lie under rootDir for the recursion to stop.
        If rootDir.FullName = childDir.FullName Then Return prevDir
        Return FindChildFolder(rootDir, childDir.Parent, childDir)
    End Function
End Class
End Namespace
