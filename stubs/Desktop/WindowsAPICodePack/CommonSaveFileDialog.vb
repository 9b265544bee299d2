' Small replacement for Microsoft.WindowsAPICodePack.Dialogs (Windows API Code Pack), which no registry serves; members = only those the project calls.
' Hands on to WPF's Microsoft.Win32.SaveFileDialog.
Namespace Microsoft.WindowsAPICodePack.Dialogs
    Public Class CommonSaveFileDialog
        Public Property Title As String
        Public Property DefaultDirectory As String
        Public Property InitialDirectory As String
        Public Property DefaultFileName As String
        Public Property DefaultExtension As String
        Public ReadOnly Property Filters As New System.Collections.Generic.List(Of CommonFileDialogFilter)
        ''' <summary>The chosen file after ShowDialog returned Ok.</summary>
        Public Property FileName As String

        Public Function ShowDialog() As CommonFileDialogResult
            Dim dlg As New Microsoft.Win32.SaveFileDialog With {
                .Title = Title,
                .DefaultDirectory = DefaultDirectory,
                .InitialDirectory = InitialDirectory,
                .FileName = DefaultFileName,
                .DefaultExt = DefaultExtension,
                .Filter = String.Join("|", Filters.Select(Function(f) f.ToWpfFilter()))
            }
            If dlg.ShowDialog() = True Then
                FileName = dlg.FileName
                Return CommonFileDialogResult.Ok
            End If
            Return CommonFileDialogResult.Cancel
        End Function
    End Class
End Namespace
