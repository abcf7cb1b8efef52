Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls GetInquiry, loads the shared library and calls Create3DViews with SelectedItems as its
''' second argument, handing on Revit's command data and element set and returning the call's
''' Result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)>
Public Class UpdateCreate3DViewsSelectedItems
    Implements IExternalCommand

    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' Any GetInquiry value but 3 proceeds to update and run; 3 returns the zero Result.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.Create3DViews"
            Dim myFileName As String = GetType(UpdateCreate3DViewsSelectedItems).Assembly.Location
            ' For ...\Tools\2020Bridge.dll the library path becomes ...\Tools\2020AddIns.dll.
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' SelectedItems in the message slot is what sets this command apart from the other
            ' Create3DViews commands.
            params(1) = "SelectedItems"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function

End Class
