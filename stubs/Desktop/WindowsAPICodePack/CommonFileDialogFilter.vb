' Small replacement for Microsoft.WindowsAPICodePack.Dialogs (Windows API Code Pack), which no registry serves; members = only those the project calls.
' A filter is a display name and a list of extensions separated by ',' or ';' (".fbx" or "fbx").
Namespace Microsoft.WindowsAPICodePack.Dialogs
    Public Class CommonFileDialogFilter
        Public Property DisplayName As String
        Public ReadOnly Property Extensions As New System.Collections.Generic.List(Of String)

        Public Sub New(rawDisplayName As String, extensionList As String)
            DisplayName = rawDisplayName
            For Each extension In extensionList.Split({","c, ";"c}, System.StringSplitOptions.RemoveEmptyEntries Or System.StringSplitOptions.TrimEntries)
                Extensions.Add(extension.TrimStart("*"c, "."c))
            Next
        End Sub

        ''' <summary>The filter in WPF's "name|*.a;*.b" form.</summary>
        Friend Function ToWpfFilter() As String
            Dim patterns = String.Join(";", Extensions.Select(Function(e) "*." & e))
            Return $"{DisplayName} ({patterns})|{patterns}"
        End Function
    End Class
End Namespace
