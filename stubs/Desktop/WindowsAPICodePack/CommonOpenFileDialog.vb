' Small replacement for Microsoft.WindowsAPICodePack.Dialogs (Windows API Code Pack), which no registry serves; members = only those the project calls.
' Hands on to WPF's Microsoft.Win32.OpenFolderDialog (IsFolderPicker) or OpenFileDialog.
Namespace Microsoft.WindowsAPICodePack.Dialogs
    Public Class CommonOpenFileDialog
        Public Property Title As String
        Public Property IsFolderPicker As Boolean
        Public Property DefaultDirectory As String
        Public Property InitialDirectory As String
        ''' <summary>The chosen folder or file after ShowDialog returned Ok.</summary>
        Public Property FileName As String

        Public Function ShowDialog() As CommonFileDialogResult
            Dim ok As Boolean?
            If IsFolderPicker Then
                Dim dlg As New Microsoft.Win32.OpenFolderDialog With {.Title = Title, .DefaultDirectory = DefaultDirectory, .InitialDirectory = InitialDirectory}
                ok = dlg.ShowDialog()
                If ok = True Then FileName = dlg.FolderName
            Else
                Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Title = Title, .DefaultDirectory = DefaultDirectory, .InitialDirectory = InitialDirectory}
                ok = dlg.ShowDialog()
                If ok = True Then FileName = dlg.FileName
            End If
            Return If(ok = True, CommonFileDialogResult.Ok, CommonFileDialogResult.Cancel)
        End Function
    End Class
End Namespace
