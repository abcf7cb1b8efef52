Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Runs the Create3DViews class from the shared library with LevelOnly as its second argument,
''' after an update of the local library copy from the network.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateCreate3DViewsLevelOnly
    Implements IExternalCommand
    ''' <summary>
    ''' Revit opens no transaction for this Manual-mode command, so Create3DViews must manage its
    ''' own transactions.
    ''' </summary>
    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' Only an inquiry value of 3 skips the update and the tool.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.Create3DViews"
            Dim myFileName As String = GetType(UpdateCreate3DViewsLevelOnly).Assembly.Location
            ' The library path is this assembly's path with 2020Bridge.dll swapped for
            ' 2020AddIns.dll.
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' LevelOnly takes the message position and is the only value that differs among the
            ' Create3DViews commands.
            params(1) = "LevelOnly"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
