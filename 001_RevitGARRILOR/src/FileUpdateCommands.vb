Imports System.Reflection
Imports System.IO
Imports System.Collections.Generic
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Forms

''' <summary>
''' Manual transaction mode means Revit opens no transaction for this command, so the invoked tool
''' must open its own before it changes the model; journaling keeps the command data so replayed
''' journals can rerun it.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdatePLinker
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Gets the licence code, finds the add-in library beside this assembly, and runs the PLinker
    ''' class in it by reflection; unlike the other commands, a code of 3 does not stop this tool
    ''' and only switches the mode string it is given.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        ' GetInquiry may first show a modal licence notice, so the tool starts only after the user
        ' closes it.
        Dim BridgeCode As Integer = GetInquiry()
        Dim InternalClassLocal As String = "Revit.GARRILOR.PLinker" 'class to execute
        ' The sibling path comes from swapping the file name inside this assembly's own full path;
        ' if the file name is not exactly 2020Bridge.dll, Replace leaves the path unchanged.
        Dim LocalAddinsDLLPath As String = GetType(UpdatePLinker).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
        Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
        Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
        ' The network path is fetched so it can be handed to GetFileUpdates, which needs the local
        ' and network copies as a pair.
        NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
        ' This must run before LoadFrom, because after an assembly is loaded its file stays open
        ' and in use for the session.
        GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
        ' Loading the same path again in one session gives back the assembly already loaded
        ' instead of reading the file a second time.
        Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
        ' CreateInstance needs the namespace-qualified type name and returns Nothing if the
        ' assembly has no such type, so the next line would then throw.
        Dim obj As Object = asm.CreateInstance(InternalClassLocal)
        ' The arguments go by late binding into the tool's own Execute, and its returned Result
        ' becomes this command's result; the message slot carries a mode string instead, for
        ' example "UpdateOnly" when the code is 3 and "RFProjects" otherwise.
        Return obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, {revit, If(BridgeCode = 3, "UpdateOnly", "RFProjects"), elements})

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateRaytraceMoveDown
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' For a code of 3 nothing runs, and the function falls through to the default Result value
    ''' with no message to the user beyond the licence notice already shown.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.RaytraceMoveDown" 'class to execute
            ' Each command builds the sibling path from its own class's assembly; all of these
            ' classes live in the same assembly, so the result is the same path.
            Dim LocalAddinsDLLPath As String = GetType(UpdateRaytraceMoveDown).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            ' Any text the invoked Execute writes into its message argument is copied back to
            ' Revit's message from the argument array.
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateRaytraceMoveUp
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.RaytraceMoveUp" 'class to execute
            Dim LocalAddinsDLLPath As String = GetType(UpdateRaytraceMoveUp).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateCADLineWeightFile
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.CADLineWeightFile" 'class to execute
            ' The same Bridge-to-Addins file swap as the other commands produces the library path
            ' that the tool is loaded from.
            Dim LocalAddinsDLLPath As String = GetType(UpdateOtherTool2).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateElecFixtureCktTagger
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.ElecFixtureCktTagger" 'class to execute
            Dim LocalAddinsDLLPath As String = GetType(UpdateOtherTool2).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

''' <summary>
''' Follows the same pattern as the move commands: it is blocked on code 3, otherwise it loads the
''' tool from the Addins library and hands on the Revit arguments unchanged.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateHomeRunCreator
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.HomeRunCreator" 'class to execute
            Dim LocalAddinsDLLPath As String = GetType(UpdateHomeRunCreator).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateTrainingSurvey
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' The survey tool is blocked for a code of 3 like the others, and it returns the default
    ''' Result when blocked.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.TrainingSurvey" 'class to execute
            Dim LocalAddinsDLLPath As String = GetType(UpdateTrainingSurvey).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateFamilyLoadForm
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
        Else
            Dim InternalClassLocal As String = "Revit.GARRILOR.FamilyLoadForm" 'class to execute
            Dim LocalAddinsDLLPath As String = GetType(UpdateFamilyLoadForm).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")
            Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
            Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
            NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020Addins.dll")
            ' Dir gives an empty string when no file matches the path, so a missing library shows
            ' a notice instead of letting LoadFrom throw.
            If Dir(LocalAddinsDLLPath) = "" Then
                'not an available dll - do not touch
                Dim msg As String = "This tool has not been completed yet and will be updated at a later time."
                ' After this notice the function ends without a Return, so Revit gets the default
                ' Result.
                MsgBox(msg)
            Else
                GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
                Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
                Dim obj As Object = asm.CreateInstance(InternalClassLocal)
                Dim ExecuteArgs As Object() = {revit, message, elements}
                Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
                message = ExecuteArgs(1)
            End If
        End If
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class Updateparametermodifier
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Loads the tool from a different pair of libraries than the Addins-based commands and always
    ''' passes "RFProjects", since a code of 3 has already left by this point.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        ' Exit Function returns the default Result value, the same as the If/Else form used by the
        ' commands above.
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
            Exit Function
        End If

        Dim InternalClassLocal As String = "Revit.GARRILOR.parametermodifier" 'class to execute
        ' Both library paths are siblings of this assembly, made by the same file-name swap with
        ' different target names.
        Dim LocalAddinsDLLPath As String = GetType(Updateparametermodifier).Assembly.Location.Replace("2020Bridge.dll", "2020ParameterXfmr.dll")
        Dim LocalAddins2DLLPath As String = GetType(Updateparametermodifier).Assembly.Location.Replace("2020Bridge.dll", "2020FormGraph.dll")
        Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
        Dim NetworkAddins2DLLPath As String 'DLL path to copy if different from local
        Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
        NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020ParameterXfmr.dll")
        NetworkAddins2DLLPath = rvt.GetNetworkPathForDll("2020FormGraph.dll")
        GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
        ' The second library goes through GetFileUpdates as well, but only the first one is loaded
        ' below.
        GetFileUpdates(LocalAddins2DLLPath, NetworkAddins2DLLPath)
        Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
        Dim obj As Object = asm.CreateInstance(InternalClassLocal)
        ' The class is taken from the ParameterXfmr library, so the FormGraph library is never
        ' loaded directly in this method.
        Return obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, {revit, "RFProjects", elements})
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateQuickClash
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Runs the same flow as Updateparametermodifier, with a different class name taken from the
    ''' same ParameterXfmr library.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim BridgeCode As Integer = GetInquiry()
        If BridgeCode = 3 Then
            'This tool is available in RF/REB projects only
            Exit Function
        End If

        Dim InternalClassLocal As String = "Revit.GARRILOR.QuickClash" 'class to execute
        Dim LocalAddinsDLLPath As String = GetType(UpdateQuickClash).Assembly.Location.Replace("2020Bridge.dll", "2020ParameterXfmr.dll")
        Dim LocalAddins2DLLPath As String = GetType(UpdateQuickClash).Assembly.Location.Replace("2020Bridge.dll", "2020FormGraph.dll")
        Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
        Dim NetworkAddins2DLLPath As String 'DLL path to copy if different from local
        Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
        NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("2020ParameterXfmr.dll")
        NetworkAddins2DLLPath = rvt.GetNetworkPathForDll("2020FormGraph.dll")
        GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
        GetFileUpdates(LocalAddins2DLLPath, NetworkAddins2DLLPath)
        Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
        Dim obj As Object = asm.CreateInstance(InternalClassLocal)
        Return obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, {revit, "RFProjects", elements})
    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateAshraeViewer
    Implements Autodesk.Revit.UI.IExternalCommand
    ''' <summary>
    ''' Skips the licence check completely, so this viewer runs whatever the licence code is.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim InternalClassLocal As String = "ADNPlugin.Revit.RMEAshraeViewer.AshraeGraphicsCommand" 'class to execute
        Dim LocalAddinsDLLPath As String = GetType(UpdateAshraeViewer).Assembly.Location.Replace("2020Bridge.dll", "ADNPlugin-RMEAshraeViewer.dll")
        Dim NetworkAddinsDLLPath As String 'DLL path to copy if different from local
        Dim rvt As New CommonRoutines 'call commom routine of locating Addins dll for the network path
        NetworkAddinsDLLPath = rvt.GetNetworkPathForDll("ADNPlugin-RMEAshraeViewer.dll")
        ' On first use the library is copied from the network path; FileCopy throws if that source
        ' cannot be read, and the command then stops with the exception.
        If Not File.Exists(LocalAddinsDLLPath) Then
            'copy network file to address locally the first time
            FileCopy(NetworkAddinsDLLPath, LocalAddinsDLLPath)
        End If

        ' This second check covers the copy having left no file; in that case the function returns
        ' the default Result.
        If File.Exists(LocalAddinsDLLPath) Then
            GetFileUpdates(LocalAddinsDLLPath, NetworkAddinsDLLPath)
            Dim asm As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(LocalAddinsDLLPath)
            Dim obj As Object = asm.CreateInstance(InternalClassLocal)
            ' The viewer's class lives in its own namespace, not under Revit.GARRILOR, and
            ' receives the original Revit arguments.
            Dim ExecuteArgs As Object() = {revit, message, elements}
            Execute = obj.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, obj, ExecuteArgs)
            message = ExecuteArgs(1)
        End If

    End Function
End Class

''' <summary>
''' Holds the shared helpers that the command classes call unqualified: the licence inquiry, the
''' update hook, the INI lookup and the file-lock probe.
''' </summary>
Module FileRoutines
    Const VersionYear As Integer = 2020 '<-- Must be updated with each install of Revit
    ''' <summary>
    ''' This value is the first argument of the status call in GetInquiry.
    ''' </summary>
    Friend Const Yearnum As Integer = 20

#Region "FileInUse"
    ''' <summary>
    ''' Returns True when the file exists but cannot be opened for exclusive read-write, and False
    ''' for a missing or free file, because a VB function with no Return gives False.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        If File.Exists(sFile) Then
            Try
                ' FreeFile supplies an unused legacy file number so this probe does not clash with
                ' other FileOpen handles.
                Dim FileNum As Short = FreeFile()
                ' LockReadWrite asks for sole access, so any other open handle on the file makes
                ' this call throw.
                FileOpen(FileNum, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                FileClose(FileNum)
            Catch
                ' Any exception counts as in use, including access-denied errors, not only sharing
                ' violations.
                Return True
            End Try
        End If
    End Function
#End Region

#Region "Auth"
    ''' <summary>
    ''' Callers treat a return of 3 as the limited case: most commands then stop, and UpdatePLinker
    ''' switches its mode instead.
    ''' </summary>
    Public Function GetInquiry() As Integer
        Dim BridgeCode As Integer = Mac2.status(Yearnum, False) 'check for active single-user login

        ' The notice is shown only for code 3, and the same code is still returned so that the
        ' caller decides whether the tool runs.
        If BridgeCode = 3 Then
            Dim LL As New LicenseInfoForm
            ' ShowDialog is modal, so the command waits until the user closes the notice.
            LL.ShowDialog()
        End If
        Return BridgeCode
    End Function

#End Region

    ''' <summary>
    ''' Every command calls this with the local and network library paths before LoadFrom, so any
    ''' update logic added here runs while the file is not yet loaded.
    ''' </summary>
    Public Sub GetFileUpdates(ByVal UpdaterPath As String, ByVal NetworkDLLPath As String)
        'currently this function isn't doing anything.
    End Sub

End Module
