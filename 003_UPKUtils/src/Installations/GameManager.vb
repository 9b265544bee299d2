' Finds package files by extension, using extensions kept in shared static state. Initialize must
' run before any lookup, because GetPackageFiles throws until it has. Clear returns the class to
' that uninitialized state. The count and path helpers all go through GetPackageFiles.
Imports System.IO
Imports UPK.Utils.GameProfiles

Namespace Installations
    Public Class GameManager
        Private Shared _isInitialized As Boolean
        Private Shared _packageExtensions As IEnumerable(Of String)

        Public Shared Sub Initialize(packageExtensions As IEnumerable(Of String))
            _packageExtensions = packageExtensions
            _isInitialized = True
        End Sub

        Public Shared Function GetPackageFileCount(directories As IEnumerable(Of DirectoryInfo), profile As IGame) As Integer
            Return directories.Sum(Function(x) GetPackageFileCount(x, profile))
        End Function

        ''' <summary>
        ''' Counts only the directory's own files, not those in subdirectories, and leaves out the
        ''' files the profile excludes.
        ''' </summary>
        Public Shared Function GetPackageFileCount(dir As DirectoryInfo, profile As IGame) As Integer
            Return GetPackageFiles(dir).Where(Function(x) Not profile.IsExcludedFile(x)).Count()
        End Function

        Public Shared Function GetPackageFiles(dir As DirectoryInfo, Optional includeSubDirectories As Boolean = False) As IEnumerable(Of FileInfo)
            If Not _isInitialized Then Throw New InvalidOperationException("GameManager not initialized")
            Dim files As New List(Of FileInfo)

            ' A directory that does not exist yields an empty list rather than an error.
            If dir.Exists Then

                ' FileInfo.Extension includes the leading dot and is lower-cased here, so the
                ' configured extensions must be lower-case and include the dot.
                files.AddRange(dir.GetFiles().Where(Function(x) _packageExtensions.Contains(x.Extension.ToLower())))

                If includeSubDirectories Then
                    For Each subDir In dir.GetDirectories()
                        Dim subFiles = GetPackageFiles(subDir, includeSubDirectories)
                        If subFiles.Any() Then
                            files.AddRange(subFiles)
                        End If
                    Next
                End If

            End If

            Return files
        End Function

        Public Shared Function GetAllPackagePaths(directory As DirectoryInfo, rootDirectory As DirectoryInfo) As IEnumerable(Of String)
            Dim packagePaths As New List(Of String)


            If GetPackageFiles(directory).Any() Then
                ' A root directory that directly holds package files is listed as an empty string.
                Dim relativeDirPath As String = ""
                If rootDirectory.FullName <> directory.FullName Then
                    ' Removes the root path plus one separator: root C:\Game and directory
                    ' C:\Game\Pkg\A give Pkg\A. Trimming first means a root given with a trailing
                    ' separator produces the same result.
                    relativeDirPath = directory.FullName.Remove(0, rootDirectory.FullName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Length + 1)
                End If
                packagePaths.Add(relativeDirPath)
            End If

            For Each subDir In directory.GetDirectories()
                Dim subPaths = GetAllPackagePaths(subDir, rootDirectory)
                If subPaths.Any() Then
                    packagePaths.AddRange(subPaths)
                End If
            Next

            Return packagePaths
        End Function

        Public Shared Sub Clear()
            _isInitialized = False
            _packageExtensions = Nothing
        End Sub

    End Class
End Namespace
