' Exercises WebFileDownloader against an HttpListener on a free local port. A background thread
' answers /file with a fixed 20000-byte body and any other path with 404. The downloader's events
' are recorded in Events in the order they are raised, and the tests check that sequence and the
' bytes written to the temporary target. xUnit makes a new instance per test, so each test has its
' own port, listener and downloader. Dispose stops the listener and deletes any saved proxy.
Imports System.Net
Imports System.Threading
Imports RFToolsWebUpdater

''' <summary>
''' The web updater's downloads, served by an HttpListener on this machine, and its version file.
''' </summary>
Public Class WebUpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' The 251-byte period does not line up with the 8192-byte read buffer, so a block written
    ''' twice or out of place would change the file.
    ''' </summary>
    Private Shared ReadOnly Served As Byte() = Enumerable.Range(0, 20000).Select(Function(i) CByte(i Mod 251)).ToArray()
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Port As Integer
    Private ReadOnly Target As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dll")
    Private ReadOnly Events As New List(Of String)
    Private WithEvents Downloader As New WebFileDownloader

    ''' <summary>Serves /file (20000 bytes) to any host name; every other path is not found.</summary>
    Public Sub New()
        ' Port 0 lets the system pick a free port, and the probe is stopped at once so that the
        ' HttpListener can take that port.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        ' The + host accepts any host name, which lets the proxy test reach this server.
        Listener.Prefixes.Add("http://+:" & Port & "/")
        Listener.Start()
        Dim Server As New Thread(
            Sub()
                Try
                    While Listener.IsListening
                        Dim Context As HttpListenerContext = Listener.GetContext()
                        If Context.Request.Url.AbsolutePath = "/file" Then
                            Context.Response.ContentLength64 = Served.Length
                            Context.Response.OutputStream.Write(Served, 0, Served.Length)
                        Else
                            Context.Response.StatusCode = 404
                        End If
                        Context.Response.Close()
                    End While
                Catch ex As Exception
                    ' The listener was stopped.
                End Try
            End Sub) With {.IsBackground = True}
        Server.Start()
        ' A proxy left saved by an earlier run would otherwise route every download through it.
        File.Delete(WebFileDownloader.SettingsFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        File.Delete(WebFileDownloader.SettingsFile)
    End Sub

    Private Sub Downloader_FileDownloadSizeObtained(iFileSize As Long) Handles Downloader.FileDownloadSizeObtained
        Events.Add("size " & iFileSize)
    End Sub
    Private Sub Downloader_AmountDownloadedChanged(iNewProgress As Long) Handles Downloader.AmountDownloadedChanged
        Events.Add("progress " & iNewProgress)
    End Sub
    Private Sub Downloader_FileDownloadComplete() Handles Downloader.FileDownloadComplete
        Events.Add("complete")
    End Sub
    Private Sub Downloader_FileDownloadStopped() Handles Downloader.FileDownloadStopped
        Events.Add("stopped")
    End Sub
    Private Sub Downloader_FileDownloadFailed(ex As Exception) Handles Downloader.FileDownloadFailed
        Events.Add("failed " & ex.GetType().Name)
    End Sub

    <Fact>
    Public Sub DownloadFileWithProgressReportsSizeProgressAndCompletionAndWritesTheFile()
        Assert.True(Downloader.DownloadFileWithProgress("http://127.0.0.1:" & Port & "/file", Target))
        Assert.Equal("size 20000", Events.First())
        ' Reads may return fewer than 8192 bytes, so the number of progress events varies, and
        ' only the final total and the non-decreasing order are checked.
        Assert.Equal("progress 20000", Events(Events.Count - 2))
        Assert.Equal("complete", Events.Last())
        Dim Amounts = Events.Skip(1).Take(Events.Count - 2).Select(Function(e) CLng(e.Split(" "c)(1))).ToList()
        Assert.Equal(Amounts.OrderBy(Function(a) a), Amounts)
        Assert.Equal(Served, File.ReadAllBytes(Target))
    End Sub

    <Fact>
    Public Sub StopDownloadEndsTheDownloadWithFileDownloadStopped()
        AddHandler Downloader.AmountDownloadedChanged, Sub(Amount) Downloader.StopDownload()
        Assert.False(Downloader.DownloadFileWithProgress("http://127.0.0.1:" & Port & "/file", Target))
        ' The handler stops the downloader on the first progress event, so the next block raises
        ' stopped, giving the sequence size, progress, stopped.
        Assert.Equal(3, Events.Count)
        Assert.StartsWith("progress", Events(1))
        Assert.Equal("stopped", Events.Last())
    End Sub

    <Fact>
    Public Sub AFailingAddressRaisesFileDownloadFailed()
        Assert.False(Downloader.DownloadFileWithProgress("http://127.0.0.1:" & Port & "/missing", Target))
        ' GetResponse throws on the 404 before any size is known. DownloadFile has no handler and
        ' lets that exception out.
        Assert.Equal({"failed WebException"}, Events)
        Assert.Throws(Of WebException)(Sub() Downloader.DownloadFile("http://127.0.0.1:" & Port & "/missing", Target))
    End Sub

    <Fact>
    Public Sub DownloadsGoThroughTheProxySavedInProxySettings()
        Directory.CreateDirectory(Path.GetDirectoryName(WebFileDownloader.SettingsFile.Replace("\", "/")))
        FileRoutines.WriteValueToIni(WebFileDownloader.SettingsFile, WebFileDownloader.ProxyKey, "http://127.0.0.1:" & Port & "/")
        ' The bytes can only arrive through the proxy, which is this listener.
        Downloader.DownloadFile("http://updates.invalid/file", Target)
        Assert.Equal(Served, File.ReadAllBytes(Target))
    End Sub

    <Fact>
    Public Sub FormatFileSizeGivesTheLargestFittingUnit()
        Assert.Equal("512 bytes", WebFileDownloader.FormatFileSize(512))
        Assert.Equal("1.50 KB", WebFileDownloader.FormatFileSize(1536))
        Assert.Equal("5.00 MB", WebFileDownloader.FormatFileSize(5L * 1024 * 1024))
        ' The Long arithmetic is needed because the value exceeds Integer: 3221225472 divided by
        ' 1024 three times gives exactly 3 GB.
        Assert.Equal("3.00 GB", WebFileDownloader.FormatFileSize(3L * 1024 * 1024 * 1024))
    End Sub

    <Fact>
    Public Sub CreateNewUpdateIniRecordsEveryLibraryAtTheFirstVersion()
        Dim UpdateIni As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files\Updates\Updates2020.ini"
        File.Delete(UpdateIni)
        FileRoutines.CreateNewUpdateIni()
        For Each Library In {"2020ParameterXfmr", "2020AddIns", "2020Bridge", "2020FormGraph", "2020Ribbon"}
            Assert.Equal("1.0.0", FileRoutines.GetValueFromUpdateIni(Library, UpdateIni))
        Next
    End Sub
End Class
