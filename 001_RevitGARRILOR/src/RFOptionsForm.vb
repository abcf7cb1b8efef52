' Builds the Customize Toolbar dialog in code and keeps it in step with RFSettings.ini through
' FileRoutines. The constructor reads the toolbar name and one ShowButton_ key for each entry of
' ButtonKeys, and the OK button's handler writes the same keys back before closing the form. Each
' check box's Name is the full key it was read from, so SaveSettings writes the boxes back without
' going through ButtonKeys again.
Imports System.Windows.Forms

''' <summary>
''' Customize Toolbar: the ribbon's tab name and one check box per button that it may leave out,
''' loaded from and saved to My Documents\RFTools Files\RFSettings.ini, where the ribbon reads them
''' at start ("false" hides a button). OK saves; Cancel saves nothing.
''' </summary>
Public Class RFOptionsForm
    Inherits Form

    ''' <summary>
    ''' The X of every ShowButton_X key that the ribbon reads.
    ''' </summary>
    Public Shared ReadOnly ButtonKeys As String() = {"ParameterTransformer", "3DSections", "ParameterScheduler", "ProjectSetup",
        "ParameterLinker", "DraftXL", "ElementTag", "QuickClash", "ProjectFolder", "ExportRVTNWC", "RFAutomator", "RunCS",
        "RayCastTools", "ZoomSelection", "OpenCADLink", "Circuiting", "FreeMove", "SpaceAndZoneTools", "GetUpdates", "Licensing"}

    Private ReadOnly SettingsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files"
    Private ReadOnly SettingsFile As String = SettingsFolder & "\RFSettings.ini"
    Private ReadOnly ToolbarNameBox As New TextBox With {.Name = "ToolbarNameBox", .Location = New Drawing.Point(110, 12), .Width = 250}
    ''' <summary>
    ''' The top-down flow starts a new column when the 300-pixel height runs out, and at 170 pixels
    ''' per box two columns fit in the 360-pixel width.
    ''' </summary>
    Private ReadOnly ButtonBoxes As New FlowLayoutPanel With {.Name = "ButtonBoxes", .FlowDirection = FlowDirection.TopDown,
        .Location = New Drawing.Point(12, 44), .Size = New Drawing.Size(360, 300)}

    Public Sub New()
        Text = "Customize Toolbar"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Drawing.Size(384, 390)

        ToolbarNameBox.Text = FileRoutines.GetValueFromUpdateIni("ToolBarName", SettingsFile)
        If ToolbarNameBox.Text = "" Then ToolbarNameBox.Text = "RF Tools"
        For Each ButtonKey As String In ButtonKeys
            ' Only the text "false", in any case, clears a box, so a missing file or key, read as
            ' "", leaves the button shown.
            ButtonBoxes.Controls.Add(New CheckBox With {.Name = "ShowButton_" & ButtonKey, .Text = ButtonKey, .Width = 170,
                .Checked = FileRoutines.GetValueFromUpdateIni("ShowButton_" & ButtonKey, SettingsFile).ToLower <> "false"})
        Next

        ' Unlike Cancel, OK has no DialogResult, so the form stays open until SaveSettings has
        ' written the file and sets the result itself.
        Dim OKButton As New Button With {.Text = "OK", .Location = New Drawing.Point(216, 355)}
        Dim CancelFormButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Drawing.Point(297, 355)}
        AddHandler OKButton.Click, AddressOf SaveSettings
        Controls.AddRange({New Label With {.Text = "Toolbar name:", .Location = New Drawing.Point(12, 15), .Width = 95}, ToolbarNameBox, ButtonBoxes, OKButton, CancelFormButton})
        AcceptButton = OKButton
        CancelButton = CancelFormButton
    End Sub

    Private Sub SaveSettings(sender As Object, e As EventArgs)
        ' File.WriteAllLines does not create folders, so the folder must exist before the first
        ' write.
        IO.Directory.CreateDirectory(SettingsFolder)
        FileRoutines.WriteValueToIni(SettingsFile, "ToolBarName", ToolbarNameBox.Text)
        ' Each call rereads and rewrites the whole file, once per box, and keeps any other keys
        ' already in it.
        For Each ButtonBox As CheckBox In ButtonBoxes.Controls
            FileRoutines.WriteValueToIni(SettingsFile, ButtonBox.Name, If(ButtonBox.Checked, "true", "false"))
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
