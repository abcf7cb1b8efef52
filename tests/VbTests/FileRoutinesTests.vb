' Checks FileRoutines' read and write rules on scratch files, and CommonRoutines' path joining on
' the real local RFTools.ini.
Imports Revit.GARRILOR

''' <summary>The INI rules that the bridge, the ribbon and the updater rest on.</summary>
Public Class FileRoutinesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary folder and
    ''' test.ini.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ini-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly IniFile As String = Path.Combine(Folder, "test.ini")

    <Fact>
    Public Sub GetValueFromUpdateIniReadsTheFirstMatchingLineOrGivesEmpty()
        ' The duplicate Path key shows that the first matching line wins.
        File.WriteAllLines(IniFile, {"[Other]=1", "[Path]=X:\a", "[Path]=X:\b"})
        Assert.Equal("X:\a", FileRoutines.GetValueFromUpdateIni("Path", IniFile))
        Assert.Equal("", FileRoutines.GetValueFromUpdateIni("Missing", IniFile))
        Assert.Equal("", FileRoutines.GetValueFromUpdateIni("Path", Path.Combine(Folder, "none.ini")))
    End Sub

    <Fact>
    Public Sub WriteValueToIniReplacesAppendsAndCreates()
        Dim NewFile As String = Path.Combine(Folder, "new.ini")
        FileRoutines.WriteValueToIni(NewFile, "2020Ribbon", "1.0.1")
        Assert.Equal({"[2020Ribbon]=1.0.1"}, File.ReadAllLines(NewFile))

        File.WriteAllLines(IniFile, {"[2020AddIns]=1.0.0", "[2020Bridge]=1.0.0"})
        FileRoutines.WriteValueToIni(IniFile, "2020AddIns", "1.0.2")
        ' A key not yet present is appended after the existing lines, which keep their order.
        FileRoutines.WriteValueToIni(IniFile, "2020FormGraph", "1.0.3")
        Assert.Equal({"[2020AddIns]=1.0.2", "[2020Bridge]=1.0.0", "[2020FormGraph]=1.0.3"}, File.ReadAllLines(IniFile))
    End Sub

    <Fact>
    Public Sub GetNetworkPathForDllJoinsTheFolderFromTheLocalRFToolsIni()
        Directory.CreateDirectory("C:/Revit/Common")
        ' The stored folder ends with a backslash, so the name is joined with no separator added.
        File.WriteAllText(CommonRoutines.LocalRFToolsIni, "[Other]=x" & vbCrLf & "[2020AddinsNetworkPath]=\\files.example\Tools\" & vbCrLf)
        Assert.Equal("\\files.example\Tools\2020AddIns.dll", New CommonRoutines().GetNetworkPathForDll("2020AddIns.dll"))
    End Sub
End Class
