' Runs the add-in updater window. The constructor reads the quiet and force switches, starts a
' spinning 3D animation and launches BackgroundWorker. Its DoWork compares component versions in a
' local ini file with a downloaded web ini and builds the list of DLLs to fetch. Those DLLs are
' downloaded into the user's Documents update folder, then copied into the install folder or,
' after an access failure, into a per-user fallback folder, recording each new version as it
' succeeds. DoWork and the WebFileDownloader event handlers do not set controls directly; they
' write shared fields and post UpdateUI through the Dispatcher, and UpdateUI closes the window
' once a final status appears.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Animation

Class MainWindow
    ''' <summary>
    ''' Declared WithEvents so that each new instance assigned in DoWork is wired to the
    ''' _Downloader_ handlers below.
    ''' </summary>
    WithEvents MyFileDownload As WebFileDownloader
    ''' <summary>
    ''' Assigned in the constructor after InitializeComponent, and the WithEvents assignment
    ''' attaches DoWork and RunWorkerCompleted before RunWorkerAsync starts it.
    ''' </summary>
    Public WithEvents BackgroundWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Used only to build the three install paths; the ini keys and DLL names in DoWork spell the
    ''' year out separately, so changing the year means changing both.
    ''' </summary>
    Const VersionYear As String = "2020"
    'Path to per user, roaming data - within this folder, application data and settings are
    'stored in named, user-specific subfolders -- C:\Users\[USERNAME]\AppData\Roaming
    Dim UserAppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    'Path to per computer, not user specific, application data folder -- C:\ProgramData
    Dim AppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    ''' <summary>
    ''' The add-in manifest in this folder decides whether DoWork copies into the per-user or the
    ''' per-computer install folder.
    ''' </summary>
    Dim PerUserAddinFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\"
    Dim PerUserInstallFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"
    Dim PerComputerInstallFolder As String = AppDataPath & "\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"

    ''' <summary>
    ''' ProgMax through ShowForceUpdate are written on the worker thread or in download events and
    ''' copied to the controls only when UpdateUI runs on the UI thread.
    ''' </summary>
    Dim ProgMax As Integer
    Dim ProgCurrent As Integer
    Dim LabelMessage As String
    Dim ProgressMessage As String
    ''' <summary>
    ''' Stored inverted: True disables the Cancel button.
    ''' </summary>
    Dim CancelDisable As Boolean
    Dim UpdateCancelled As Boolean
    ''' <summary>
    ''' Enables the Force Update button; DoWork sets it only when every component is already
    ''' current.
    ''' </summary>
    Dim ShowForceUpdate As Boolean
    Dim PerformForceUpdate As Boolean
    ''' <summary>
    ''' Versions recorded locally for each component, read from the local ini or defaulted to
    ''' "1.0.0".
    ''' </summary>
    Dim CurrentVersion_ParameterXfmr As String
    Dim CurrentVersion_AddIns As String
    Dim CurrentVersion_Bridge As String
    Dim CurrentVersion_FormGraph As String
    Dim CurrentVersion_Ribbon As String
    ''' <summary>
    ''' Versions published in the downloaded web ini; each one is written to the local ini only
    ''' after its DLL has been copied.
    ''' </summary>
    Dim WebVersion_ParameterXfmr As String
    Dim WebVersion_AddIns As String
    Dim WebVersion_Bridge As String
    Dim WebVersion_FormGraph As String
    Dim WebVersion_Ribbon As String
    ''' <summary>
    ''' Set by the quiet switch, by UpdateUI after its first final message, and after an elevated
    ''' copy is launched; while True, most message boxes are skipped and DoWork closes the window at
    ''' the end.
    ''' </summary>
    Dim QuietInstall As Boolean
    Sub New()
        InitializeComponent()
        ' Started before the window is shown so the model spins while the worker runs.
        RotateStory()

        ' The argument match is a case-insensitive substring test, so "-quiet", "/Quiet" or
        ' "QUIET" all count; " -force" passed by the elevated relaunch sets PerformForceUpdate.
        Dim CommandLines As String() = Environment.GetCommandLineArgs
        QuietInstall = False
        PerformForceUpdate = False
        For Each foo In CommandLines
            If foo.ToLower.Contains("quiet") Then
                QuietInstall = True
                ' In quiet mode the window is hidden but still created, because the worker posts
                ' its status and close calls through this window's Dispatcher.
                Hide()
            End If
            If foo.ToLower.Contains("force") Then
                PerformForceUpdate = True
            End If
        Next

        BackgroundWorker = New System.ComponentModel.BackgroundWorker
        ' All checking and copying runs on the worker thread so the animation and Cancel button
        ' stay responsive.
        BackgroundWorker.RunWorkerAsync()
    End Sub
    Private Sub RotateStory()
        Dim myStoryboard As Storyboard

        ' Every ModelVisual3D child gets a transform that shares this one named rotation object,
        ' so all of them turn together.
        Dim AngleRotationX As AxisAngleRotation3D = Me.myAngleRotation

        For Each item In MainViewport3D.Children
            If item.[GetType]() Is GetType(ModelVisual3D) Then

                Dim ModelVisual As ModelVisual3D = DirectCast(item, ModelVisual3D)

                AngleRotationX.Axis = New Vector3D(0, 1, 0)

                Dim aRotationX As New RotateTransform3D
                aRotationX.Rotation = AngleRotationX
                ModelVisual.Transform = aRotationX

                Dim myDoubleAnimationX As New DoubleAnimation
                ' From Angle + 360 down to Angle covers exactly one full turn per 10 s; with Angle
                ' 0 that is 360 to 0, repeated forever.
                myDoubleAnimationX.From = AngleRotationX.Angle + 360
                myDoubleAnimationX.To = AngleRotationX.Angle
                myDoubleAnimationX.AutoReverse = False
                myDoubleAnimationX.RepeatBehavior = RepeatBehavior.Forever
                myDoubleAnimationX.Duration = TimeSpan.FromSeconds(10)


                myStoryboard = New Storyboard()
                myStoryboard.Children.Add(myDoubleAnimationX)
                ' The target is resolved by name, which is why Begin is given this window as the
                ' name-scope owner.
                Storyboard.SetTargetName(myDoubleAnimationX, "myAngleRotation")
                Storyboard.SetTargetProperty(myDoubleAnimationX, New PropertyPath(AxisAngleRotation3D.AngleProperty))

                myStoryboard.Begin(Me)
            End If
        Next
    End Sub
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles MyFileDownload.FileDownloadSizeObtained
        'Convert filsize from long to int for progress
        ProgMax = Convert.ToInt32(iFileSize)
        ProgCurrent = 0
        ' BeginInvoke queues UpdateUI on the UI thread without waiting, since this event may
        ' arrive off the UI thread.
        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
    End Sub
    Private Sub _Downloader_FileDownloadComplete() Handles MyFileDownload.FileDownloadComplete
        ProgCurrent = 0
        LabelMessage = "Comparing Version Information"
        ProgressMessage = ""
        ' Cancel is disabled between downloads; the download loop in DoWork enables it again
        ' before each file.
        CancelDisable = True

        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
    End Sub
    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles MyFileDownload.FileDownloadFailed
        If QuietInstall = False Then
            ' Only the message is shown here; DoWork decides success per file from the return
            ' value of DownloadFileWithProgress.
            MsgBox("An error has occured during download: " & ex.Message)
        End If
    End Sub
    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles MyFileDownload.AmountDownloadedChanged
        ProgressMessage = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(ProgMax) & " downloaded"
        ProgCurrent = Convert.ToInt32(iNewProgress)
        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
    End Sub
    Private Sub _Downloader_FileDownloadStopped() Handles MyFileDownload.FileDownloadStopped
        ' The download loop checks this flag before each file; once set, DoWork returns before the
        ' copy stage, so no final status is shown and the quiet-mode close is not posted.
        UpdateCancelled = True
        CancelDisable = True
        LabelMessage = "Update Cancelled"
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
    End Sub
    'Perform Update By First Checking Versions and Determinig Required Update
    Private Sub BackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork

        ' Reset at the start of every run, because the Force Update button can start the worker
        ' again on this same window.
        UpdateCancelled = False
        ShowForceUpdate = False
        ProgCurrent = 0
        ProgMax = 100
        ProgressMessage = "Waiting..."

        Dim PerUserData As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim DownloadPath As String = PerUserData & "\RFTools Files\Updates\"
        ' My.Computer.FileSystem.CreateDirectory does nothing if the folder exists, so this is
        ' safe on every run.
        My.Computer.FileSystem.CreateDirectory(DownloadPath)

        Dim LocalFile As String = DownloadPath & "Updates2020.ini"

        If File.Exists(LocalFile) Then
            CurrentVersion_ParameterXfmr = FileRoutines.GetValueFromUpdateIni("2020ParameterXfmr", LocalFile)
            CurrentVersion_AddIns = FileRoutines.GetValueFromUpdateIni("2020AddIns", LocalFile)
            CurrentVersion_Bridge = FileRoutines.GetValueFromUpdateIni("2020Bridge", LocalFile)
            CurrentVersion_FormGraph = FileRoutines.GetValueFromUpdateIni("2020FormGraph", LocalFile)
            CurrentVersion_Ribbon = FileRoutines.GetValueFromUpdateIni("2020Ribbon", LocalFile)
        Else
            ' With no local ini yet, every component is treated as version "1.0.0".
            FileRoutines.CreateNewUpdateIni()
            CurrentVersion_ParameterXfmr = "1.0.0"
            CurrentVersion_AddIns = "1.0.0"
            CurrentVersion_Bridge = "1.0.0"
            CurrentVersion_FormGraph = "1.0.0"
            CurrentVersion_Ribbon = "1.0.0"
        End If


        Dim UpdateFile2020 As String = DownloadPath & "WebUpdates2020.ini"
        'Download revit update file
        Try
            MyFileDownload = New WebFileDownloader()
            ' The web ini is saved next to the local one; a failure here is reported and the code
            ' continues with default web versions.
            MyFileDownload.DownloadFile("https://www.addin-vendor.example/updates/WebUpdates2020.ini", UpdateFile2020)

        Catch ex As Exception
            MsgBox("Error retrieving updates: " & ex.Message, , "Unable To Connect To Web Updates")
        End Try

        If File.Exists(UpdateFile2020) Then
            WebVersion_ParameterXfmr = FileRoutines.GetValueFromUpdateIni("2020ParameterXfmr", UpdateFile2020)
            WebVersion_AddIns = FileRoutines.GetValueFromUpdateIni("2020AddIns", UpdateFile2020)
            WebVersion_Bridge = FileRoutines.GetValueFromUpdateIni("2020Bridge", UpdateFile2020)
            WebVersion_FormGraph = FileRoutines.GetValueFromUpdateIni("2020FormGraph", UpdateFile2020)
            WebVersion_Ribbon = FileRoutines.GetValueFromUpdateIni("2020Ribbon", UpdateFile2020)
        Else
            ' Without a web ini, each web version falls back to the same default used for a fresh
            ' local ini.
            WebVersion_ParameterXfmr = "1.0.0"
            WebVersion_AddIns = "1.0.0"
            WebVersion_Bridge = "1.0.0"
            WebVersion_FormGraph = "1.0.0"
            WebVersion_Ribbon = "1.0.0"
        End If


        ' Fallback mode: once True, library DLLs go to the per-user 2020UpdatedLibraries folder
        ' instead of the install folder, and every GoTo StartMain rebuilds the update list with
        ' this flag set.
        Dim PerUserPermissionError As Boolean = False
' Re-entered from the permission checks below, so the list is rebuilt from scratch each time.
StartMain:
        Dim arrUpdates2020() As String

        ' Sized to one element so the first matching component can use index 0; when nothing
        ' matches, the count stays 0 and the update is skipped.
        ReDim Preserve arrUpdates2020(0)
        Dim intUpdates2020 As Integer
        intUpdates2020 = 0

        ' A component is queued if the web version is newer, a forced update was requested, or
        ' fallback mode is on. Example: only Bridge newer and no flags gives one entry,
        ' "2020Bridge.dll", and a count of 1.
        If FileRoutines.IsNewerVersion(WebVersion_ParameterXfmr, CurrentVersion_ParameterXfmr) Or PerformForceUpdate Or PerUserPermissionError = True Then
            ReDim Preserve arrUpdates2020(intUpdates2020)
            arrUpdates2020(intUpdates2020) = "2020ParameterXfmr.dll"
            intUpdates2020 = intUpdates2020 + 1
        End If
        If FileRoutines.IsNewerVersion(WebVersion_AddIns, CurrentVersion_AddIns) Or PerformForceUpdate Or PerUserPermissionError = True Then
            ReDim Preserve arrUpdates2020(intUpdates2020)
            arrUpdates2020(intUpdates2020) = "2020AddIns.dll"
            intUpdates2020 = intUpdates2020 + 1
        End If
        If FileRoutines.IsNewerVersion(WebVersion_Bridge, CurrentVersion_Bridge) Or PerformForceUpdate Or PerUserPermissionError = True Then
            ReDim Preserve arrUpdates2020(intUpdates2020)
            arrUpdates2020(intUpdates2020) = "2020Bridge.dll"
            intUpdates2020 = intUpdates2020 + 1
        End If
        If FileRoutines.IsNewerVersion(WebVersion_FormGraph, CurrentVersion_FormGraph) Or PerformForceUpdate Or PerUserPermissionError = True Then
            ReDim Preserve arrUpdates2020(intUpdates2020)
            arrUpdates2020(intUpdates2020) = "2020FormGraph.dll"
            intUpdates2020 = intUpdates2020 + 1
        End If
        ' The ribbon DLL is not added just for fallback mode, only for a newer version or a forced
        ' update, because it is never redirected to the per-user folder.
        If FileRoutines.IsNewerVersion(WebVersion_Ribbon, CurrentVersion_Ribbon) Or PerformForceUpdate Then
            ReDim Preserve arrUpdates2020(intUpdates2020)
            arrUpdates2020(intUpdates2020) = "2020Ribbon.dll"
            intUpdates2020 = intUpdates2020 + 1
        End If

        Dim UpdateError As Boolean = False

        If intUpdates2020 = 0 Then
            LabelMessage = "All Files Are Up To Date"
            ProgressMessage = "File versions: " & CurrentVersion_ParameterXfmr & ", " & CurrentVersion_AddIns & ", " & CurrentVersion_Bridge & ", " & CurrentVersion_FormGraph & ", " & CurrentVersion_Ribbon
            CancelDisable = True
            ShowForceUpdate = True
            Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
            ' Skips the download and copy stages but still reaches the quiet-mode close at the
            ' end.
            GoTo SkipToDoWorkEnd
        End If

StartUpdate:

        Try
            Dim DestDir As String = ""
            ' A per-user manifest means a per-user install; otherwise the per-computer plugin
            ' folder is the target.
            If File.Exists(PerUserAddinFolder & "ZenvarexToolsForRevit2020.addin") Then
                DestDir = PerUserInstallFolder
            Else
                DestDir = PerComputerInstallFolder
            End If

            'Check for permissions and append files to updated files array if necessary
            If PerUserPermissionError = False Then
                ' A Bridge DLL left in either fallback folder from an earlier run switches this
                ' run straight into fallback mode.
                If File.Exists(PerUserData & "\RFTools Files\Updates\2020UpdatedLibraries\2020Bridge.dll") Or File.Exists("C:\RFTools\2020UpdatedLibraries\2020Bridge.dll") Then
                    PerUserPermissionError = True
                    GoTo StartMain
                Else
                    Dim ParameterXfmr As Short
                    Try
                        ' Each probe opens the downloaded copy for exclusive read-write and closes
                        ' it at once; only UnauthorizedAccessException switches to fallback mode,
                        ' and other errors such as a missing file are ignored.
                        ParameterXfmr = FreeFile()
                        FileOpen(ParameterXfmr, DownloadPath & "2020ParameterXfmr.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(ParameterXfmr)
                    Catch ex As Exception
                        If TypeOf ex Is UnauthorizedAccessException Then
                            PerUserPermissionError = True
                            GoTo StartMain
                        End If
                    End Try

                    Dim AddIns As Short
                    Try
                        AddIns = FreeFile()
                        FileOpen(AddIns, DownloadPath & "2020AddIns.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(AddIns)
                    Catch ex As Exception
                        If TypeOf ex Is UnauthorizedAccessException Then
                            PerUserPermissionError = True
                            GoTo StartMain
                        End If
                    End Try

                    Dim Bridge As Short
                    Try
                        Bridge = FreeFile()
                        FileOpen(Bridge, DownloadPath & "2020Bridge.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(Bridge)
                    Catch ex As Exception
                        If TypeOf ex Is UnauthorizedAccessException Then
                            PerUserPermissionError = True
                            GoTo StartMain
                        End If
                    End Try

                    Dim FormGraph As Short
                    Try
                        FormGraph = FreeFile()
                        FileOpen(FormGraph, DownloadPath & "2020FormGraph.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(FormGraph)
                    Catch ex As Exception
                        If TypeOf ex Is UnauthorizedAccessException Then
                            PerUserPermissionError = True
                            GoTo StartMain
                        End If
                    End Try
                End If
            End If

            'Download all files that need updating
            MyFileDownload = New WebFileDownloader()
            Dim DownloadedFiles As New List(Of String)
            Dim i As Integer = 1
            For Each foo As String In arrUpdates2020
                If UpdateCancelled = True Then
                    Exit For
                End If
                CancelDisable = False
                ' N is the number of queued files, so with three queued files the label reads
                ' "Downloading file 1 of 3", then "2 of 3".
                LabelMessage = "Downloading file " & i & " of " & arrUpdates2020.Length
                Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                ' Only files that download successfully are copied later; a failed download marks
                ' the run as completed with errors but does not stop the loop.
                If MyFileDownload.DownloadFileWithProgress("https://www.addin-vendor.example/updates/" & foo, DownloadPath & foo) Then
                    DownloadedFiles.Add(foo)
                Else
                    UpdateError = True
                End If
                i += 1
            Next

            If UpdateCancelled = True Then
                Exit Sub
            End If

            'Create updated libraries folder if necessary
            Try
                ' Errors are ignored because a missing destination is caught per file below,
                ' either as a copy failure or as an install folder that is not found.
                My.Computer.FileSystem.CreateDirectory(DestDir)
                If PerUserPermissionError = True Then
                    My.Computer.FileSystem.CreateDirectory(PerUserData & "\RFTools Files\Updates\2020UpdatedLibraries\")
                End If
            Catch ex As Exception
                'Nothing to do - proceed
            End Try

            i = 1
            ' The counter shown here is still out of the queued total, so if one of three
            ' downloads failed, the labels run "1 of 3" and "2 of 3".
            For Each foo As String In DownloadedFiles
' Target of the lock retry; the counter is not advanced when the code jumps back here.
RetryThisFile:
                LabelMessage = "Updating File " & i & " of " & arrUpdates2020.Length
                Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                Dim FileCopyDest As String = DestDir & foo

                ' In fallback mode, or when this DLL already has a fallback copy, it goes to the
                ' per-user folder; the ribbon DLL always goes to the install folder.
                If (PerUserPermissionError = True Or File.Exists(PerUserData & "\RFTools Files\Updates\2020UpdatedLibraries\" & foo)) AndAlso Not foo.Contains("2020Ribbon") Then
                    FileCopyDest = PerUserData & "\RFTools Files\Updates\2020UpdatedLibraries\" & foo
                End If

                ' Outside fallback mode a missing destination file means the install folder could
                ' not be found, which is handled by the final Else branch.
                If File.Exists(FileCopyDest) Or PerUserPermissionError = True Then
                    Dim stillLocked As Boolean = False
                    Try
                        Dim TestLocked As Short
                        TestLocked = FreeFile()
                        ' An exclusive open fails while the host application holds the DLL; any
                        ' exception other than UnauthorizedAccessException is treated as a lock.
                        FileOpen(TestLocked, FileCopyDest, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(TestLocked)
                    Catch ex As Exception
                        If TypeOf ex Is UnauthorizedAccessException Then
                            ' Access denied is tolerated in fallback mode and for the ribbon, so
                            ' the copy is still attempted and its own failure is handled below.
                            If PerUserPermissionError = True Or foo.Contains("2020Ribbon") = True Then
                                'Do nothing - this allows non-admin install files to install!
                                GoTo ProceedWithCopy
                            End If
                            PerUserPermissionError = True
                            ' First access denial on an install file: switch to fallback mode and
                            ' rebuild the list, which downloads the queued files again.
                            GoTo StartMain
                        Else
                            stillLocked = True
                        End If
                    End Try
                    If stillLocked = True Then
                        LabelMessage = "Waiting for user to close Revit before continuing..."
                        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                        ' Waits on the worker thread with no retry limit, so the loop only moves
                        ' on once the file is released.
                        System.Threading.Thread.Sleep(3000)
                        GoTo RetryThisFile
                    End If
ProceedWithCopy:
                    Try
                        ' Overwrites the destination; the version is written to the local ini only
                        ' after the copy succeeds, so a failed file is queued again on the next
                        ' run.
                        File.Copy(DownloadPath & foo, FileCopyDest, True)

                        If foo.Contains("2020ParameterXfmr") Then
                            FileRoutines.WriteValueToIni(LocalFile, "2020ParameterXfmr", WebVersion_ParameterXfmr)
                        ElseIf foo.Contains("2020AddIns") Then
                            FileRoutines.WriteValueToIni(LocalFile, "2020AddIns", WebVersion_AddIns)
                        ElseIf foo.Contains("2020Bridge") Then
                            FileRoutines.WriteValueToIni(LocalFile, "2020Bridge", WebVersion_Bridge)
                        ElseIf foo.Contains("2020FormGraph") Then
                            FileRoutines.WriteValueToIni(LocalFile, "2020FormGraph", WebVersion_FormGraph)
                        ElseIf foo.Contains("2020Ribbon") Then
                            FileRoutines.WriteValueToIni(LocalFile, "2020Ribbon", WebVersion_Ribbon)
                        End If
                    Catch ex As Exception
                        ' The first copy failure outside fallback mode restarts the whole update
                        ' in fallback mode.
                        If Not PerUserPermissionError = True Then
                            PerUserPermissionError = True
                            If Not QuietInstall Then
                                MsgBox("Failed to update using the default method.  This could be caused by lack of admin privileges.  The updater will now attempt the update using an alternate method.", vbOKOnly, "Update Alternate Method")
                            End If
                            GoTo StartMain
                        End If
                        ' A ribbon failure in fallback mode with no other errors is not counted as
                        ' an error, because its version is recorded anyway.
                        If foo.Contains("2020Ribbon") Then
                            If UpdateError = False Then
                                If Not QuietInstall Then
                                    If Not PerformForceUpdate Then
                                        MsgBox("Tools have been updated, but the ribbon interface has not.  You may need administrator privileges to update this file." & vbCrLf & vbCrLf & "THIS UPDATER WILL NOW RETRY THE FILE UPDATE AS ADMINISTRATOR." & vbCrLf & vbCrLf & "You may also try re-installing the latest version of the application from www.addin-vendor.example" & vbCrLf & vbCrLf & ex.Message)
                                        'now re-write the version file to prevent ongoing re-install problems with the ribbon
                                        FileRoutines.WriteValueToIni(LocalFile, "2020Ribbon", WebVersion_Ribbon)

                                        ' Relaunches this same executable with the "runas" verb
                                        ' and " -force", so the elevated copy forces every file
                                        ' and, already forced, takes the plain-message branch
                                        ' instead of relaunching again.
                                        Dim exeName As String = GetType(MainWindow).Assembly.Location
                                        Dim startInfo As New System.Diagnostics.ProcessStartInfo()
                                        startInfo.Verb = "runas"
                                        startInfo.UseShellExecute = True
                                        startInfo.FileName = exeName
                                        startInfo.Arguments = " -force"
                                        System.Diagnostics.Process.Start(startInfo)
                                        ' Suppresses further messages from this instance and makes
                                        ' it close when DoWork ends.
                                        QuietInstall = True
                                    Else
                                        MsgBox("Tools have been updated, but the ribbon interface has not." & vbCrLf & vbCrLf & "You may try re-installing the latest version of the application from www.addin-vendor.example" & vbCrLf & vbCrLf & ex.Message)
                                    End If
                                End If
                                ' Recording the ribbon version even though the copy failed stops
                                ' this run from queuing the ribbon again.
                                FileRoutines.WriteValueToIni(LocalFile, "2020Ribbon", WebVersion_Ribbon)
                            Else
                                If Not QuietInstall Then
                                    MsgBox("There was an error updating the file " & foo & ".  Try running the Update again or contact support@addin-vendor.example if the problem persists.  You may also try re-installing the latest version of the applications from www.addin-vendor.example" & vbCrLf & vbCrLf & ex.Message)
                                End If
                                UpdateError = True
                            End If
                        Else
                            If Not QuietInstall Then
                                MsgBox("There was an error updating the file " & foo & ".  Try running the Update again or contact support@addin-vendor.example if the problem persists.  You may also try re-installing the latest version of the applications from www.addin-vendor.example" & vbCrLf & vbCrLf & ex.Message)
                            End If
                            UpdateError = True
                        End If
                    End Try
                Else
                    If Not QuietInstall Then
                        MsgBox("Unable to locate the install folder on this computer.  Verify that the tools are installed correctly or contact support@addin-vendor.example if the problem persists.", vbOKOnly, "Install Files not Found")
                    End If
                    UpdateError = True
                End If

ContinueCopyingFiles:
                i = i + 1
            Next
        Catch ex As Exception
            If Not QuietInstall Then
                MsgBox("Error: " & ex.Message)
            End If
            UpdateError = True
        End Try

        ' These two exact strings are what UpdateUI tests to show the final message and close the
        ' window.
        If UpdateError Then
            LabelMessage = "Update Completed With Errors"
        Else
            LabelMessage = "Finished Update"
        End If

        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
SkipToDoWorkEnd:
        ' Quiet runs close here, including the up-to-date case, which UpdateUI does not close
        ' itself.
        If QuietInstall Then

            Me.Dispatcher.BeginInvoke(New CloseUIDelegate(AddressOf CloseUI))
        End If

    End Sub
    Private Sub CloseUI()
        Close()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread and copies the shared fields into the controls; Maximum is set after
    ''' Value, so a Value above the old Maximum is clamped first.
    ''' </summary>
    Private Sub UpdateUI()
        'Update Progress Bar
        ProgBar.Value = ProgCurrent
        ProgBar.Maximum = ProgMax
        'Update Message Bar
        Label1.Content = LabelMessage
        lblProgress.Content = ProgressMessage
        CancelButton.IsEnabled = Not CancelDisable
        ForceUpdateButton.IsEnabled = ShowForceUpdate
        ' The final status closes the window; setting QuietInstall stops the message from
        ' appearing again if another queued UpdateUI call runs before the window closes.
        If LabelMessage = "Update Completed With Errors" Then
            If QuietInstall = False Then
                MsgBox("Update Completed With Errors", , "RF Tools Updater")
                QuietInstall = True
            End If
            Close()


        ElseIf LabelMessage = "Finished Update" Then
            If QuietInstall = False Then
                MsgBox("Finished Update", , "RF Tools Updater")
                QuietInstall = True
            End If
            Close()
        End If

    End Sub
    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted

    End Sub
    Private Sub CancelButton_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        If MyFileDownload IsNot Nothing Then
            ' Stopping raises FileDownloadStopped, which sets UpdateCancelled so the download loop
            ' exits before the next file.
            MyFileDownload.StopDownload()
        End If
    End Sub
    Private Sub LinkLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles LinkLabel.MouseDown
        Try
            Process.Start("www.addin-vendor.example")
        Catch ex As Exception
            MsgBox("Unable to open web page.  Please go to www.addin-vendor.example", vbOKOnly, "Web error")
        End Try
    End Sub
    Private Sub ForceUpdateButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ForceUpdateButton.Click
        PerformForceUpdate = True
        ' Reuses the same worker; the click is ignored while a run is still in progress.
        If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()
    End Sub
    Private Sub ProxyLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ProxyLabel.MouseDown
        Dim ShowProxy As New ProxySettings
        ShowProxy.ShowDialog()
    End Sub

    ''' <summary>
    ''' Both delegates exist only to pass UpdateUI and CloseUI to Dispatcher.BeginInvoke from other
    ''' threads.
    ''' </summary>
    Private Delegate Sub UpdateUIDelegate()
    Private Delegate Sub CloseUIDelegate()
End Class
