Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
''' <summary>
''' Runs Create3DViews from the shared library with DrawBox as its second argument, after
''' FileRoutines refreshes the local 2020AddIns.dll from the path CommonRoutines gives.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateCreate3DViewsDrawBox
    Implements IExternalCommand
    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' A GetInquiry value of 3 ends the command without loading anything.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.Create3DViews"
            Dim myFileName As String = GetType(UpdateCreate3DViewsDrawBox).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            ' The library is loaded from the local path only after the update, so the run uses the
            ' refreshed file.
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' DrawBox replaces Revit's message; the element set is passed on as received.
            params(1) = "DrawBox"
            params(2) = elements
            ' CreateInstance returns Nothing if Create3DViews is absent, and the GetType call here
            ' then throws.
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function

End Class
