''' <summary>
''' Starts the WPF application: it carries stored user settings forward once, then builds the main
''' window with its view model and a title showing the assembly version.
''' </summary>
Public Class Application
    Sub New()
        ' The flag is cleared and saved right after Upgrade, so this carry-forward happens on one
        ' launch only.
        If My.Settings.UpdateSettings Then
            My.Settings.Upgrade()
            My.Settings.UpdateSettings = False
            My.Settings.Save()
        End If
    End Sub

    Protected Overrides Sub OnStartup(e As System.Windows.StartupEventArgs)
        Try
            Dim additionalInfo As String = String.Empty

            Dim view = New MainView With {.DataContext = New MainViewModel()}
            view.Title = String.Format("Unreal 3 UPK Explorer {0}{1}", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version, additionalInfo)
            MainWindow = view
            MainWindow.Show()

        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.ToString(), "Unreal 3 UPK Explorer", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Shutdown(1)
        End Try
    End Sub
End Class
