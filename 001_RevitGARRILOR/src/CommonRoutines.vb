''' <summary>
''' Routines that every bridge command shares for finding the network copies of its libraries.
''' </summary>
Public Class CommonRoutines
    ''' <summary>
    ''' The local copy of the network's RFTools.ini, written by the ribbon's CheckRibbonUpdates.
    ''' </summary>
    Public Const LocalRFToolsIni As String = "C:\Revit\Common\RFTools.ini"

    ''' <summary>
    ''' Returns the network path of the named library: the folder in [2020AddinsNetworkPath] of the
    ''' local RFTools.ini (it ends with a separator) followed by the name, or the name alone when no folder
    ''' is recorded.
    ''' </summary>
    Public Function GetNetworkPathForDll(ByVal DllName As String) As String
        Return FileRoutines.GetValueFromUpdateIni("2020AddinsNetworkPath", LocalRFToolsIni) & DllName
    End Function
End Class
