''' <summary>
''' The proxy that the updater's downloads use: OK saves the address in RFSettings.ini, where
''' WebFileDownloader reads it (empty: the system's proxy); Cancel saves nothing.
''' </summary>
Class ProxySettings
    Sub New()
        InitializeComponent()
        ProxyAddressBox.Text = FileRoutines.GetValueFromUpdateIni(WebFileDownloader.ProxyKey, WebFileDownloader.SettingsFile)
    End Sub

    Private Sub OKButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OKButton.Click
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files")
        FileRoutines.WriteValueToIni(WebFileDownloader.SettingsFile, WebFileDownloader.ProxyKey, ProxyAddressBox.Text.Trim())
        DialogResult = True
    End Sub
End Class
