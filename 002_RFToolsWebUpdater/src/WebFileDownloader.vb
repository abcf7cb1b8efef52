Imports System.IO
Imports System.Net

''' <summary>
''' Downloads the updater's files over HTTP(S), through the proxy saved in Proxy Settings or else the
''' system's. DownloadFileWithProgress reports its progress through events, for MainWindow's progress
''' bar; StopDownload (the Cancel button) ends it.
''' </summary>
Public Class WebFileDownloader
    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadStopped()
    Public Event FileDownloadFailed(ByVal ex As Exception)

    ''' <summary>The key in RFSettings.ini that holds the proxy address saved in Proxy Settings.</summary>
    Public Const ProxyKey As String = "ProxyAddress"
    Private StopRequested As Boolean = False

    ''' <summary>My Documents\RFTools Files\RFSettings.ini, where Proxy Settings saves the proxy.</summary>
    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files\RFSettings.ini"
        End Get
    End Property

    ''' <summary>The saved proxy, else the system's, with the user's credentials.</summary>
    Private Shared Function GetProxy() As IWebProxy
        Dim ProxyAddress As String = FileRoutines.GetValueFromUpdateIni(ProxyKey, SettingsFile)
        Dim Proxy As IWebProxy = If(ProxyAddress = "", WebRequest.DefaultWebProxy, New WebProxy(ProxyAddress))
        If Proxy IsNot Nothing Then Proxy.Credentials = CredentialCache.DefaultCredentials
        Return Proxy
    End Function

    ''' <summary>Downloads the file at once; any failure is thrown to the caller.</summary>
    Public Sub DownloadFile(ByVal URL As String, ByVal LocalPath As String)
        Using Client As New WebClient
            Client.Proxy = GetProxy()
            Client.DownloadFile(URL, LocalPath)
        End Using
    End Sub

    ''' <summary>
    ''' Downloads the file in blocks, raising FileDownloadSizeObtained, then AmountDownloadedChanged
    ''' after each block, then FileDownloadComplete, and returns True. After StopDownload it raises
    ''' FileDownloadStopped and returns False; on an error it raises FileDownloadFailed and returns False.
    ''' </summary>
    Public Function DownloadFileWithProgress(ByVal URL As String, ByVal LocalPath As String) As Boolean
        Try
            Dim Request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            Request.Proxy = GetProxy()
            Using Response As WebResponse = Request.GetResponse(),
                  Source As Stream = Response.GetResponseStream(),
                  Target As New FileStream(LocalPath, FileMode.Create)
                RaiseEvent FileDownloadSizeObtained(Response.ContentLength)
                Dim Buffer(8191) As Byte
                Dim Downloaded As Long = 0
                Dim Count As Integer = Source.Read(Buffer, 0, Buffer.Length)
                While Count > 0
                    If StopRequested Then
                        RaiseEvent FileDownloadStopped()
                        Return False
                    End If
                    Target.Write(Buffer, 0, Count)
                    Downloaded += Count
                    RaiseEvent AmountDownloadedChanged(Downloaded)
                    Count = Source.Read(Buffer, 0, Buffer.Length)
                End While
            End Using
            RaiseEvent FileDownloadComplete()
            Return True
        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
            Return False
        End Try
    End Function

    ''' <summary>Ends the download under way at its next block; this downloader starts no other.</summary>
    Public Sub StopDownload()
        StopRequested = True
    End Sub

    ''' <summary>A size in bytes as people read it: "512 bytes", "1.50 KB", "5.00 MB", "3.00 GB".</summary>
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then Return Size & " bytes"
        Dim Units As String() = {"KB", "MB", "GB"}
        Dim Value As Double = Size / 1024
        Dim UnitIndex As Integer = 0
        While Value >= 1024 AndAlso UnitIndex < Units.Length - 1
            Value /= 1024
            UnitIndex += 1
        End While
        Return Value.ToString("0.00") & " " & Units(UnitIndex)
    End Function
End Class
