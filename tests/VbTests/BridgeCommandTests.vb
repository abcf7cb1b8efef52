' Drives the bridge's commands through RunCommand, which gives each command a fresh Revit 2020
' session and captures its console output. Meanwhile a DialogAnswerer presses buttons on the modal
' forms the command opens and records each one. The tests check the Result, the recorded forms,
' the output and the shared files: RFSettings.ini, the local RFTools.ini and the viewer library.
' These tests depend on the assembly-wide setting in DialogAnswerer.vb that turns off parallel
' runs.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Revit.GARRILOR

''' <summary>
''' The bridge's commands, called as Revit calls them when their buttons are pressed. The licence
''' client here always refuses (code 3).
''' </summary>
Public Class BridgeCommandTests
    Private ReadOnly BridgeFolder As String = Path.GetDirectoryName(GetType(ConfigureToolbar).Assembly.Location)
    Private ReadOnly SettingsFile As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files\RFSettings.ini"
    ''' <summary>
    ''' Seen entries take the form "title: text", and LicenseInfoForm's title is "RF Tools
    ''' Licensing", so this prefix matches that form.
    ''' </summary>
    Private Const LicenseNotice As String = "RF Tools Licensing: "

    ''' <summary>Runs the command on a Revit 2020 session, capturing what it writes to the console.</summary>
    Friend Shared Function RunCommand(Command As IExternalCommand, ByRef Output As String) As Result
        Dim Writer As New StringWriter
        ' Console.Out is restored in Finally so that a command that throws does not leave later
        ' tests writing into this StringWriter. Callers that pass a literal "" discard the output.
        Dim OldOut As TextWriter = Console.Out
        Console.SetOut(Writer)
        Try
            Return Command.Execute(New ExternalCommandData With {.Application = New UIApplication(New Application("2020"))}, "", New ElementSet)
        Finally
            Console.SetOut(OldOut)
            Output = Writer.ToString()
        End Try
    End Function

    <Fact>
    Public Sub ToolCommandStopsAtTheLicenseNotice()
        Dim Output As String = ""
        Using Answerer As New DialogAnswerer(DialogAnswerer.Press("Close"))
            ' A refused licence still yields Succeeded, and the empty output shows the command
            ' wrote nothing to the console.
            Assert.Equal(Result.Succeeded, RunCommand(New UpdateCreate3DViews, Output))
            Assert.StartsWith(LicenseNotice & "No active RF Tools 2020 license", Answerer.Seen.Single())
        End Using
        Assert.Equal("", Output)
    End Sub

    <Fact>
    Public Sub UpdateRunRFAutomatorStopsAtTheLicenseNotice()
        Using Answerer As New DialogAnswerer(DialogAnswerer.Press("Close"))
            ' CreateInstance returns Nothing for an unknown name, so this test also requires the
            ' class to exist under that full name.
            Assert.Equal(Result.Succeeded, RunCommand(CType(GetType(UpdateLicenseInfo).Assembly.CreateInstance("Revit.GARRILOR.UpdateRunRFAutomator"), IExternalCommand), ""))
            Assert.StartsWith(LicenseNotice, Answerer.Seen.Single())
        End Using
    End Sub

    <Fact>
    Public Sub UpdatePLinkerRunsPLinkerInUpdateOnlyModeWhenTheLicenseIsRefused()
        Dim Output As String = ""
        Using Answerer As New DialogAnswerer(DialogAnswerer.Press("Close"))
            Assert.Equal(Result.Succeeded, RunCommand(New UpdatePLinker, Output))
            Assert.StartsWith(LicenseNotice, Answerer.Seen.Single())
        End Using
        ' After the notice this command goes on and runs PLinker in UpdateOnly mode.
        Assert.Equal("PLinker: UpdateOnly", Output.Trim())
    End Sub

    ''' <summary>Moves the viewer library from beside the bridge into a network folder named in RFTools.ini.</summary>
    Private Function PrepareAshraeViewer(NetworkFolderName As String) As String
        Dim LocalDll As String = Path.Combine(BridgeFolder, "ADNPlugin-RMEAshraeViewer.dll")
        Dim NetworkFolder As String = Path.Combine(BridgeFolder, "network")
        Directory.CreateDirectory(NetworkFolder)
        ' The copy is made only while the local file exists, so a run after one that deleted it
        ' reuses the network copy already there.
        If File.Exists(LocalDll) Then File.Copy(LocalDll, Path.Combine(NetworkFolder, "ADNPlugin-RMEAshraeViewer.dll"), True)
        File.Delete(LocalDll)
        Directory.CreateDirectory("C:/Revit/Common")
        ' The trailing separator is needed because GetNetworkPathForDll appends the name directly.
        ' Naming a folder that was never created leaves the network copy missing.
        File.WriteAllText(CommonRoutines.LocalRFToolsIni, "[2020AddinsNetworkPath]=" & Path.Combine(BridgeFolder, NetworkFolderName) & "/" & vbCrLf)
        Return LocalDll
    End Function

    <Fact>
    Public Sub UpdateAshraeViewerCopiesTheLibraryFromTheNetworkOnFirstUseAndRunsIt()
        Dim LocalDll As String = PrepareAshraeViewer("network")
        Dim Output As String = ""
        Using Answerer As New DialogAnswerer()
            Assert.Equal(Result.Succeeded, RunCommand(New UpdateAshraeViewer, Output))
            Assert.Empty(Answerer.Seen)
        End Using
        Assert.True(File.Exists(LocalDll))
        Assert.Equal("AshraeGraphicsCommand:", Output.Trim())
    End Sub

    <Fact>
    Public Sub UpdateAshraeViewerStopsWithTheExceptionWhenTheNetworkCopyIsMissing()
        Dim LocalDll As String = PrepareAshraeViewer("missing")
        ' ThrowsAny also accepts subclasses such as FileNotFoundException.
        Assert.ThrowsAny(Of IOException)(Function() RunCommand(New UpdateAshraeViewer, ""))
        Assert.False(File.Exists(LocalDll))
    End Sub

    <Fact>
    Public Sub UpdateLicenseInfoShowsTheLicenseForm()
        Using Answerer As New DialogAnswerer(DialogAnswerer.Press("Close"))
            Assert.Equal(Result.Succeeded, RunCommand(New UpdateLicenseInfo, ""))
            Assert.StartsWith(LicenseNotice, Answerer.Seen.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureToolbarSavesTheToolbarNameAndAHiddenButton()
        ' With no settings file, the form starts from "RF Tools" with every box checked.
        File.Delete(SettingsFile)
        Using Answerer As New DialogAnswerer(
            Sub(Dialog)
                DialogAnswerer.Find(Of Windows.Forms.TextBox)(Dialog, Function(t) t.Name = "ToolbarNameBox").Text = "My Tools"
                ' Find searches nested controls, which matters here because the check boxes sit
                ' inside the ButtonBoxes panel.
                DialogAnswerer.Find(Of Windows.Forms.CheckBox)(Dialog, Function(c) c.Name = "ShowButton_DraftXL").Checked = False
                DialogAnswerer.Press("OK")(Dialog)
            End Sub)
            RunCommand(New ConfigureToolbar, "")
        End Using
        Assert.Equal("My Tools", FileRoutines.GetValueFromUpdateIni("ToolBarName", SettingsFile))
        Assert.Equal("false", FileRoutines.GetValueFromUpdateIni("ShowButton_DraftXL", SettingsFile))
        ' SaveSettings writes every box, so an untouched one is stored as "true".
        Assert.Equal("true", FileRoutines.GetValueFromUpdateIni("ShowButton_QuickClash", SettingsFile))
    End Sub

    <Fact>
    Public Sub ConfigureToolbarCancelSavesNothing()
        File.Delete(SettingsFile)
        Using Answerer As New DialogAnswerer(
            Sub(Dialog)
                DialogAnswerer.Find(Of Windows.Forms.CheckBox)(Dialog, Function(c) c.Name = "ShowButton_DraftXL").Checked = False
                DialogAnswerer.Press("Cancel")(Dialog)
            End Sub)
            RunCommand(New ConfigureToolbar, "")
        End Using
        ' Cancel has no click handler, so nothing is written.
        Assert.False(File.Exists(SettingsFile))
    End Sub
End Class
