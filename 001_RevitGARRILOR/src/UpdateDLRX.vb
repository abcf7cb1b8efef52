' Provides a set of Revit external commands that each act as a thin launcher for a tool that lives
' in a separate add-in assembly. Every launcher first calls FileRoutines.GetInquiry and stops when
' it returns 3. Otherwise it derives the add-in path by swapping the bridge file name in its own
' assembly's location, asks CommonRoutines for the matching network path, and passes both paths to
' FileRoutines.GetFileUpdates. Only after that step does it load the assembly with
' Assembly.LoadFrom, create the tool type by its full name and call that object's Execute through
' late binding. Revit's arguments pass straight through, and the returned object becomes the
' command's Result.
Imports System.Reflection
Imports Autodesk.Revit
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.UI


''' <summary>
''' Manual transaction mode means Revit opens no transaction around this command, so any model
''' change must be wrapped in a transaction by the tool that gets invoked. The same attribute set is
''' repeated on every launcher in this file.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateShowSelection
    Implements IExternalCommand

    ''' <summary>
    ''' Returns whatever the loaded tool's Execute returns. The message the tool writes is copied
    ''' back to Revit's ByRef message, which Revit displays when the result is Failed.
    ''' </summary>
    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        ' Only the value 3 aborts; any other return value continues to the update and launch
        ' steps.
        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            ' Leaving here skips the assignment to RevitResults, so Revit receives the default
            ' value of Result and nothing is refreshed or loaded.
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        ' Full type name, namespace included, that CreateInstance looks up in the add-in assembly.
        ' CreateInstance(String) is case-sensitive, so this must match the tool class exactly.
        strmenu = "Revit.GARRILOR.ShowSelection"

        ' Example: if this assembly was loaded from C:\Tools\2020Bridge.dll, the result is
        ' C:\Tools\2020AddIns.dll. String.Replace is ordinal and case-sensitive, so a location
        ' that does not contain 2020Bridge.dll exactly comes back unchanged and points at this
        ' assembly itself.
        strSource = GetType(Revit.GARRILOR.UpdateShowSelection).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        ' The network path is looked up by the add-in's file name, so this name has to agree with
        ' the one substituted into strSource above.
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' Runs before the load so this launch uses the local file as it stands after the call.
        ' Once an assembly has been loaded from a path, later LoadFrom calls with that path in the
        ' same process return the copy already loaded.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        ' CreateInstance uses the public parameterless constructor and returns Nothing when no
        ' type has this name. In that case the GetType call below throws NullReferenceException.
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' Kept in a named array rather than written inline because reflection writes ByRef
        ' parameter values back into the array passed to InvokeMember. Index 1 is the message
        ' slot.
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' Late-bound call by name: the target only needs a public Execute whose parameters accept
        ' these three values, not any interface known here. If no such method exists, InvokeMember
        ' throws MissingMethodException. The Object result is converted to Result on assignment.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        ' Without this copy, Revit would see only the message it passed in, not anything the tool
        ' set.
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Same launch sequence as UpdateShowSelection, aimed at the CktNameAndRating type, including the
''' write-back of the tool's message.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateCktNameAndRating
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        ' Each launcher calls GetInquiry itself, so whatever it checks is evaluated again on every
        ' invocation of this command, before any file work.
        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.CktNameAndRating"

        ' Going through GetType on a class of this assembly anchors the path to the folder the
        ' bridge was loaded from, not to the process's current directory.
        strSource = GetType(Revit.GARRILOR.UpdateCktNameAndRating).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' GetFileUpdates receives the local add-in path first and the network path second. Both
        ' refer to the same 2020AddIns.dll file name.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        ' A fresh tool instance is created on every launch, so instance fields of the tool do not
        ' carry over from one click to the next.
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' An exception thrown inside the tool's Execute reaches this line wrapped in
        ' TargetInvocationException. There is no Try block here, so it propagates to Revit.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Unlike the message-forwarding launchers, this one passes a fixed string in the message slot and
''' keeps no reference to the argument array.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateFamilyParamScheduler
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.FamilyParamScheduler"

        ' The add-in path is derived the same way as in the other launchers, so all of them load
        ' their tool types from the one 2020AddIns.dll beside the bridge.
        strSource = GetType(Revit.GARRILOR.UpdateFamilyParamScheduler).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' The inline array is discarded after the call, so any ByRef message the tool writes is
        ' lost and Revit's message stays as it came in. The tool receives the literal RFProjects
        ' as its incoming message.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revit, "RFProjects", elements})

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the ModelExport type, using the same fixed-message call shape as
''' UpdateFamilyParamScheduler.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateModelExport
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.ModelExport"

        strSource = GetType(Revit.GARRILOR.UpdateModelExport).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        ' The local is declared as strNetpath but read below as strNetPath. Visual Basic
        ' identifiers are case-insensitive, so both spellings name the same variable.
        Dim strNetpath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' Because the message argument is a literal, the tool's Execute must take a String in the
        ' second position. Whether that parameter is ByRef has no effect on this caller.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revit, "RFProjects", elements})

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the ElementTag type, passing the fixed RFProjects string as the message.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateElementTag
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.ElementTag"

        ' strTarget, declared above, is never assigned in this method; the target path is carried
        ' by strSource alone.
        strSource = GetType(Revit.GARRILOR.UpdateElementTag).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetpath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' Revit's ElementSet is passed through as the same object, so elements the tool adds to it
        ' are what Revit highlights if the tool reports failure.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revit, "RFProjects", elements})

        Return RevitResults

    End Function

End Class


''' <summary>
''' Carries the command attributes but does not implement IExternalCommand, so Revit cannot list or
''' run it as an external command. Its Execute takes a UIApplication instead of command data.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateFamilyParamScheduler2

    ''' <summary>
    ''' Returns the tool's Result, or the default Result value when GetInquiry returns 3.
    ''' </summary>
    Public Function Execute(ByVal revitApp As UIApplication) As Result

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        ' The tool class named here must expose an Execute that accepts a single UIApplication,
        ' unlike the three-argument signature the other launchers call.
        strmenu = "Revit.GARRILOR.FamilyParamScheduler2"

        strSource = GetType(Revit.GARRILOR.UpdateFamilyParamScheduler2).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetpath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' One-element argument array: only the UIApplication is forwarded, and there is no message
        ' or element set to pass back.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revitApp})

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the FreeMove type and forwards Revit's message both ways through the argument array.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateFreeMove
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.FreeMove"

        strSource = GetType(Revit.GARRILOR.UpdateFreeMove).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        ' A new CommonRoutines instance is created on each call, so no looked-up path is cached
        ' between runs of this command.
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' The current message value is copied into the array. The tool sees what Revit passed in,
        ' and any change it makes appears only in ExecuteArgs(1).
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the CircuitTagForSchedule type with the full pass-through of command data, message and
''' elements.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateCircuitTagForSchedule
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.CircuitTagForSchedule"

        strSource = GetType(Revit.GARRILOR.UpdateCircuitTagForSchedule).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' If this call throws, the exception leaves Execute before the assembly is loaded, so the
        ' tool never runs on that attempt.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        ' Reading index 1 after the call is what makes the ByRef message round trip work. Reading
        ' it before the call would return the original value.
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the RaytraceMoveToClosestWall type, using the same message-forwarding sequence as the
''' other pass-through launchers.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateRaytraceMoveToClosestWall
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.RaytraceMoveToClosestWall"

        ' The replaced file name is always 2020AddIns.dll here, so every pass-through launcher in
        ' this group depends on the same add-in file being present beside the bridge.
        strSource = GetType(Revit.GARRILOR.UpdateRaytraceMoveToClosestWall).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' The ExternalCommandData object passed first is Revit's own, giving the tool the
        ' application and active document of this invocation.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the RaytraceElementCreatorSub type with full pass-through of command data, message and
''' elements.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateRaytraceElementCreatorSub
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.RaytraceElementCreatorSub"

        strSource = GetType(Revit.GARRILOR.UpdateRaytraceElementCreatorSub).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' The update call and the load below use the same strSource, so the file refreshed is
        ' exactly the file loaded.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the OpenSelectedLink type. The launch sequence is unchanged, but the add-in name is
''' written as 2020Addins.dll.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateOpenSelectedLink
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.OpenSelectedLink"

        ' Only the search text 2020Bridge.dll must match case exactly. The replacement is inserted
        ' as written, so the resulting path ends in 2020Addins.dll.
        strSource = GetType(Revit.GARRILOR.UpdateOpenSelectedLink).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        ' The same spelling as above is passed here, so the local and network names agree within
        ' this launcher.
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the ReloadCADLink type, using the 2020Addins.dll spelling for both the local path and
''' the network lookup.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateReloadCADLink
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.ReloadCADLink"

        strSource = GetType(Revit.GARRILOR.UpdateReloadCADLink).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' If CreateInstance returned Nothing, ExtEvent.GetType fails on this line before any
        ' argument is used.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the OtherTool2 type, forwarding Revit's message both ways.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateOtherTool2
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.OtherTool2"

        ' Assembly.Location is the full path of the file the bridge assembly was loaded from,
        ' including its file name, which is why a file-name replacement gives a sibling path.
        strSource = GetType(Revit.GARRILOR.UpdateOtherTool2).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the SetRevitIniValues type with the standard three-argument pass-through.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateSetRevitIniValues
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.SetRevitIniValues"

        strSource = GetType(Revit.GARRILOR.UpdateSetRevitIniValues).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        ' The value copied back is typed Object in the array and is converted to String on
        ' assignment to message.
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class


''' <summary>
''' Launches the CreateViewsAndSheets type, but with a fixed message string like the fixed-message
''' launchers.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)> _
Public Class UpdateCreateViewsAndSheets
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.CreateViewsAndSheets"

        ' Assembly.Location depends only on the assembly that holds the named type.
        ' UpdateOtherTool2 is compiled into the same assembly as this class, so the path is the
        ' same as when this class's own type is used.
        strSource = GetType(Revit.GARRILOR.UpdateOtherTool2).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' The literal DLRUD is what the tool receives as its message. Since the inline array is
        ' not kept, Revit's message is returned unchanged.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revit, "DLRUD", elements})

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the DXL type with the fixed DLRUD message, following the same pattern as
''' UpdateCreateViewsAndSheets.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateDXL
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result
        Dim intAnswer As Integer
        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String, strTarget As String

        strmenu = "Revit.GARRILOR.DXL"

        ' Unlike the launcher above, this one anchors the path on its own type. Both resolve to
        ' the same bridge location.
        strSource = GetType(Revit.GARRILOR.UpdateDXL).Assembly.Location.Replace("2020Bridge.dll", "2020Addins.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020Addins.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        ' The second argument is a String literal, so the tool's Execute must accept a String in
        ' that position. A mismatched signature surfaces as MissingMethodException.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, {revit, "DLRUD", elements})

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the SpaceAndZoneTools type. This launcher and those after it declare only the two
''' strings they use.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateSpaceAndZoneTools
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        ' Renaming or moving the tool class in the add-in requires changing this string, since
        ' nothing checks it until CreateInstance runs.
        strmenu = "Revit.GARRILOR.SpaceAndZoneTools"

        strSource = GetType(Revit.GARRILOR.UpdateSpaceAndZoneTools).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' The update runs on every launch, even when the add-in was already loaded by an earlier
        ' command in this session.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the RemoveFromCkt type with full pass-through of command data, message and elements.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateRemoveFromCkt
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        strmenu = "Revit.GARRILOR.RemoveFromCkt"

        ' The path depends only on where this bridge file sits, so the add-in must be deployed in
        ' the same folder.
        strSource = GetType(Revit.GARRILOR.UpdateRemoveFromCkt).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        ' This write-back lets a failure message set by the tool reach Revit's error display.
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the MergeCkts type, forwarding Revit's message both ways.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateMergeCkts
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        strmenu = "Revit.GARRILOR.MergeCkts"

        ' If the location does not contain 2020Bridge.dll, strSource is the bridge itself, and the
        ' MergeCkts type name would then be looked up in the bridge assembly.
        strSource = GetType(Revit.GARRILOR.UpdateMergeCkts).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' The return value of the tool's Execute becomes this command's Result unchanged, so
        ' Succeeded, Cancelled or Failed from the tool is what Revit sees.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the OpenProjectFolder type with the standard pass-through.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateOpenProjectFolder
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        strmenu = "Revit.GARRILOR.OpenProjectFolder"

        ' Each launcher repeats this derivation independently, so one that anchors on a different
        ' type still yields the same path only while both classes share an assembly.
        strSource = GetType(Revit.GARRILOR.UpdateOpenProjectFolder).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the RunRFAutomator type, forwarding Revit's message both ways.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateRunRFAutomator
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        strmenu = "Revit.GARRILOR.RunRFAutomator"

        strSource = GetType(Revit.GARRILOR.UpdateRunRFAutomator).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        FileRoutines.GetFileUpdates(strSource, strNetPath)

        ' LoadFrom loads into the load-from context, so dependencies of the add-in can also be
        ' resolved from the add-in's own folder.
        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class

''' <summary>
''' Launches the CSRunner type. Like every pass-through launcher here, it returns only after the
''' tool's Execute completes.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)>
Public Class UpdateCSRunner
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim RevitResults As Result

        Dim intAnswer As Integer

        intAnswer = FileRoutines.GetInquiry()
        If intAnswer = 3 Then
            Exit Function
        End If

        Dim strmenu As String, strSource As String

        strmenu = "Revit.GARRILOR.CSRunner"

        strSource = GetType(Revit.GARRILOR.UpdateCSRunner).Assembly.Location.Replace("2020Bridge.dll", "2020AddIns.dll")

        Dim common As New CommonRoutines
        Dim strNetPath As String = common.GetNetworkPathForDll("2020AddIns.dll")

        ' Must stay ahead of LoadFrom. Moving it after the load would refresh the file only after
        ' the already loaded copy is in use.
        FileRoutines.GetFileUpdates(strSource, strNetPath)

        Dim RDLAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(strSource)
        Dim ExtEvent As Object = RDLAssembly.CreateInstance(strmenu)
        Dim ExecuteArgs As Object() = {revit, message, elements}
        ' The three elements match IExternalCommand.Execute's parameters in order, so a tool
        ' written as an ordinary external command can be invoked unchanged.
        RevitResults = ExtEvent.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, ExtEvent, ExecuteArgs)
        ' Without this line, any message the tool sets for Revit would be dropped.
        message = ExecuteArgs(1)

        Return RevitResults

    End Function

End Class
