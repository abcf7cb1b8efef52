Imports System.Windows.Forms

''' <summary>
''' Shows the state of this computer's RF Tools licence as the licence client reports it: the notice
''' that GetInquiry shows when no licence is active, and the Licensing/Activation button's window.
''' </summary>
Public Class LicenseInfoForm
    Inherits Form

    Public Sub New()
        Dim LicenseCode As Integer = Mac2.status(FileRoutines.Yearnum, False)
        Text = "RF Tools Licensing"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Drawing.Size(420, 140)

        Dim InfoLabel As New Label With {.Name = "InfoLabel", .Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(396, 80)}
        If LicenseCode = 3 Then
            InfoLabel.Text = "No active RF Tools 2020 license was found for this computer (status 3)." & vbCrLf & vbCrLf &
                "The tools for RF/REB projects are not available until a license is activated. Please contact your administrator or the supplier."
        Else
            InfoLabel.Text = "RF Tools 2020 license status: " & LicenseCode & "."
        End If

        Dim CloseButton As New Button With {.Text = "Close", .DialogResult = DialogResult.OK, .Location = New Drawing.Point(333, 105)}
        Controls.Add(InfoLabel)
        Controls.Add(CloseButton)
        AcceptButton = CloseButton
        CancelButton = CloseButton
    End Sub
End Class
