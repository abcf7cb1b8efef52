Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Shows the toolbar-options form modally and ends the command once it closes, without any inquiry
''' or library load.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class ConfigureToolbar
    Implements IExternalCommand

    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myForm As New RFOptionsForm
        myForm.ShowDialog()
        myForm.Dispose()
        ' The dialog's outcome is never read, so every run returns the zero value of Result.
        Return Nothing
    End Function
End Class
