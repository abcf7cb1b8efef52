Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Runs the shared MultiTag tool with LightTypeSwitch as its second argument: after an update of
''' the local library from its network copy, the library is loaded and MultiTag's Execute is invoked
''' by reflection.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateMultiTagLightTypeSwitch
    Implements IExternalCommand

    ''' <summary>
    ''' Because the command is marked TransactionMode.Manual, Revit opens no transaction around it,
    ''' so MultiTag must start its own before it changes the model.
    ''' </summary>
    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' When GetInquiry returns 3, nothing is updated or run and Nothing converts to the zero
        ' value of Result.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.MultiTag"
            Dim myFileName As String = GetType(UpdateMultiTagLightTypeSwitch).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' LightTypeSwitch is passed where Revit's message would go; only this text differs
            ' from the other MultiTag commands.
            params(1) = "LightTypeSwitch"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
