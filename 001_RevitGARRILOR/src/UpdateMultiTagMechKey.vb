Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Runs the MultiTag tool from the shared library with MechKey as its second argument, after an
''' update of the local 2020AddIns.dll from the network path CommonRoutines reports.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateMultiTagMechKey
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' An inquiry result of 3 leaves the library untouched and runs no tool.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.MultiTag"
            Dim myFileName As String = GetType(UpdateMultiTagMechKey).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            ' The refresh comes before LoadFrom because a loaded assembly stays in the process,
            ' and a later LoadFrom of the same path returns that copy rather than rereading the
            ' file.
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            Dim params(2) As Object
            params(0) = revit
            ' MechKey replaces Revit's message as MultiTag's second Execute argument; it is the
            ' only value that differs from the other MultiTag commands.
            params(1) = "MechKey"
            params(2) = elements
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            Return myResult
        End If
        Return Nothing
    End Function

End Class
