Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls GetInquiry, brings the local 2020AddIns.dll in line with the network copy, loads it, and
''' calls MultiTag's Execute with LightCktSwitch as the second argument, returning its Result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateMultiTagLightCktSwitch
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' The value 3 from GetInquiry is the only one that stops the update and the tool.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.MultiTag"
            Dim myFileName As String = GetType(UpdateMultiTagLightCktSwitch).Assembly.Location
            ' With this assembly at ...\Tools\2020Bridge.dll, the library path becomes
            ' ...\Tools\2020AddIns.dll.
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' LightCktSwitch occupies the message slot; the Result MultiTag returns is passed
            ' straight back to Revit.
            params(1) = "LightCktSwitch"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
