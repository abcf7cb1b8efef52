Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls GetInquiry, refreshes and loads the shared library, then runs its Create3DViews class with
''' an empty second argument plus Revit's command data and element set, returning that class's
''' Result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateCreate3DViews
    Implements IExternalCommand

    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' A value of 3 from GetInquiry skips everything and returns the zero Result.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.Create3DViews"
            Dim myFileName As String = GetType(UpdateCreate3DViews).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            ' CommonRoutines gives the network path of 2020AddIns.dll; GetFileUpdates receives it
            ' with the local path before the file is loaded.
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' This command sends an empty string in the message slot, where the other
            ' Create3DViews commands send a variant name.
            params(1) = ""
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
