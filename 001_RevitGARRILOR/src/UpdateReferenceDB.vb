Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Calls GetInquiry, lets FileRoutines refresh the local 2020AddIns.dll from the path
''' CommonRoutines gives, then loads that file and runs its ReferenceDB class by reflection with the
''' same revit, message and elements values Revit supplied.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)> _
Public Class UpdateReferenceDB
    Implements IExternalCommand

    Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim myInquiry As Integer
        myInquiry = FileRoutines.GetInquiry()
        ' Only a value of 3 bypasses the work below; every other value goes on to update and run
        ' the tool.
        If myInquiry = 3 Then
        Else
            Dim myClassName As String = "Revit.GARRILOR.ReferenceDB"
            Dim myFileName As String = GetType(UpdateReferenceDB).Assembly.Location
            myFileName = myFileName.Replace("2020Bridge.dll", "2020AddIns.dll")
            Dim myCommonRoutines = New CommonRoutines
            Dim myNetworkFileName As String = myCommonRoutines.GetNetworkPathForDll("2020AddIns.dll")
            FileRoutines.GetFileUpdates(myFileName, myNetworkFileName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(myFileName)
            'Get the type to use
            Dim myInstance As Object = myAssembly.CreateInstance(myClassName)
            ' The array keeps Revit's argument order, revit, message, elements, because
            ' InvokeMember binds Execute by name and by these argument types.
            Dim params(2) As Object
            params(0) = revit
            params(1) = message
            params(2) = elements
            ' CreateInstance returns Nothing when ReferenceDB is not in the library, and GetType
            ' then throws; otherwise the returned Object is converted to Result at run time.
            Dim myResult As Result = myInstance.GetType().InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, myInstance, params)
            message = params(1)
            Return myResult
        End If
        Return Nothing
    End Function
End Class
