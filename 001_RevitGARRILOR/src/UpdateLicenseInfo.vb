Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Opens the licence-info form as a modal dialog, with no GetInquiry call and no library load.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateLicenseInfo
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myForm As LicenseInfoForm = New LicenseInfoForm
        ' ShowDialog blocks until the form closes; how it was closed is ignored, and Nothing
        ' converts to the zero value of Result.
        myForm.ShowDialog()
        myForm.Dispose()
        Return Nothing
    End Function

End Class
