' Small replacement for Microsoft.WindowsAPICodePack.Dialogs (Windows API Code Pack), which no registry serves; members = only those the project calls.
Namespace Microsoft.WindowsAPICodePack.Dialogs
    Public Enum CommonFileDialogResult
        Ok = 1
        Cancel = 2
    End Enum
End Namespace
