Imports System.IO
Imports System.Runtime.CompilerServices
Namespace Utils
Public Module FileInfoExtensions

   <Extension>
   Public Function GetRelativePath(fileInfo As FileInfo, rootPath As String) As String

      ' Cuts rootPath plus one separator, a trailing one of rootPath's own included, so "C:\a" and "C:\a\b.txt" give "b.txt".
      Return fileInfo.FullName.Substring(rootPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Length + 1)

   End Function

End Module
End Namespace
