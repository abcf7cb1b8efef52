Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Refreshes the shared library unless GetInquiry returns 3, loads it and runs Create3DViews with
''' Ceiling as its second argument, returning that call's Result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)>
Public Class UpdateCreate3DViewsCeiling
    Implements IExternalCommand

    ''' <summary>
    ''' Marked TransactionMode.Manual, so Revit starts no transaction and Create3DViews must open
    ''' its own to change the model.
    ''' </summary>
    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' A GetInquiry result of 3 skips the update and the tool.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.Create3DViews"
            Dim myFileName As String = GetType(UpdateCreate3DViewsCeiling).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            ' The update runs before LoadFrom, because an assembly loaded into the process is not
            ' reread from a changed file.
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' Ceiling fills the message position; only this text differs from the sibling
            ' Create3DViews commands.
            params(1) = "Ceiling"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function

End Class
