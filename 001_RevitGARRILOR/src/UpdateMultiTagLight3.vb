Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls GetInquiry, then loads 2020AddIns.dll from this assembly's folder and calls the Execute
''' method of its MultiTag class with revit, the text Light3 and the element set, returning that
''' call's Result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateMultiTagLight3
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' Any GetInquiry value other than 3 leads to the update and the tool run.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.MultiTag"
            Dim myFileName As String = GetType(UpdateMultiTagLight3).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            ' The network copy's path comes from CommonRoutines and is handed with the local path
            ' to GetFileUpdates, which runs before LoadFrom so the refreshed file is what gets
            ' loaded.
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' Light3 fills the message slot, so Revit's own message never reaches MultiTag.
            params(1) = "Light3"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
