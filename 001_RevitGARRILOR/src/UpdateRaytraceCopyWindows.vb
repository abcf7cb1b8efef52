Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls FileRoutines.GetInquiry, refreshes the local tool library from its network copy, loads it
''' and hands Revit's own command arguments unchanged to the Execute method of the
''' RaytraceCopyWindows class inside it, returning that method's result.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateRaytraceCopyWindows
    Implements IExternalCommand

    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' A GetInquiry result of 3 skips the update, the load and the tool alike, and falls
        ' through to Return Nothing, which gives the zero value of Result.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.RaytraceCopyWindows"
            Dim myFileName As String = GetType(UpdateRaytraceCopyWindows).Assembly.Location
            ' The library is looked for beside this assembly: ...\Tools\2020Bridge.dll becomes
            ' ...\Tools\2020AddIns.dll.
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            ' The update has to run before LoadFrom, since an assembly already loaded into the
            ' process is not reloaded when its file changes.
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            params(1) = message
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            message = params(1)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
