''' <summary>
''' The updater's start: WPF generates Sub Main from Application.xaml, which opens MainWindow.
''' </summary>
Class Application
End Class
