Imports System.IO
Imports System.Runtime.CompilerServices
Namespace Utils
Public Module FileInfoExtensions

   <Extension>
   Public Function GetRelativePath(fileInfo As FileInfo, rootPath As String) As String

      ' Cuts rootPath plus one separator unless rootPath already ends with one, so "C:\a" and "C:\a\b.txt" give "b.txt".
      Dim endsWithSeparator = rootPath.Length > 0 AndAlso (rootPath(rootPath.Length - 1) = Path.DirectorySeparatorChar OrElse rootPath(rootPath.Length - 1) = Path.AltDirectorySeparatorChar)
      Return fileInfo.FullName.Substring(rootPath.Count + If(endsWithSeparator, 0, 1))

   End Function

End Module
End Namespace
