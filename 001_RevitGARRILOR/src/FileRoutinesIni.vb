Imports System.IO

''' <summary>
''' The INI routines of FileRoutines, and the comparison of the versions they read. Both the bridge
''' (2020Bridge.dll) and the web updater, which runs alone, compile this file; in each it joins the
''' module under that part's root namespace.
''' </summary>
Partial Public Module FileRoutines
    ''' <summary>
    ''' Returns the text that follows the first line holding "[ParameterName]=", or an empty string
    ''' when the file or the key is missing.
    ''' </summary>
    Public Function GetValueFromUpdateIni(ParameterName As String, ByVal INIPathToRead As String) As String
        GetValueFromUpdateIni = ""
        ' The assignment just above already set the result to empty, so leaving here returns ""
        ' for a missing file.
        If Dir(INIPathToRead) = "" Then
            Exit Function
        End If

        Dim ReadINI As Array 'read lines from text file
        Dim ReadINIList As New List(Of String) 'create list variable for efficiency
        ' ReadAllLines reads the whole file at once, so a large INI file is held in memory in full
        ' for the search.
        ReadINI = System.IO.File.ReadAllLines(INIPathToRead)
        ReadINIList.AddRange(ReadINI)
        Array.Clear(ReadINI, 0, ReadINI.Length) 'clear array for memory

        'find search value and get the text that follows it
        Dim AdtLine As Integer
        For AdtLine = 0 To ReadINIList.Count - 1
            ' InStr returns 0 when there is no match, which VB treats as False; a match anywhere
            ' in the line counts, and the first matching line wins over any duplicates.
            If InStr(ReadINIList(AdtLine), "[" & ParameterName & "]=") Then
                ' Mid is 1-based and the offset adds the two brackets, the equals sign and one;
                ' for the key Path and the line "[Path]=X:\a" it starts at character 8 and returns
                ' "X:\a".
                GetValueFromUpdateIni = Mid(ReadINIList(AdtLine), Len(ParameterName) + 4)
                Exit For
            End If
        Next
        Return GetValueFromUpdateIni
    End Function

    ''' <summary>
    ''' Sets "[ParameterName]=Value" in the INI file: the first line holding the key is replaced,
    ''' else the line is appended; a missing file is created.
    ''' </summary>
    Public Sub WriteValueToIni(ByVal INIPathToWrite As String, ParameterName As String, ByVal Value As String)
        Dim Lines As New List(Of String)
        If File.Exists(INIPathToWrite) Then
            Lines.AddRange(File.ReadAllLines(INIPathToWrite))
        End If
        Dim NewLine As String = "[" & ParameterName & "]=" & Value
        Dim LineIndex As Integer = Lines.FindIndex(Function(Line) InStr(Line, "[" & ParameterName & "]=") > 0)
        If LineIndex = -1 Then
            Lines.Add(NewLine)
        Else
            Lines(LineIndex) = NewLine
        End If
        File.WriteAllLines(INIPathToWrite, Lines)
    End Sub

    ''' <summary>
    ''' Writes My Documents\RFTools Files\Updates\Updates2020.ini with every library at version
    ''' 1.0.0, the versions assumed when no update has been recorded yet.
    ''' </summary>
    Public Sub CreateNewUpdateIni()
        Dim UpdatesFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\RFTools Files\Updates\"
        Directory.CreateDirectory(UpdatesFolder)
        File.WriteAllLines(UpdatesFolder & "Updates2020.ini", {"[2020ParameterXfmr]=1.0.0", "[2020AddIns]=1.0.0", "[2020Bridge]=1.0.0", "[2020FormGraph]=1.0.0", "[2020Ribbon]=1.0.0"})
    End Sub

    ''' <summary>
    ''' True when WebVersion is newer than CurrentVersion, compared part by part as numbers, so that
    ''' 1.10.0 is newer than 1.9.0; values that are not versions, such as a missing key's "", are
    ''' compared as text.
    ''' </summary>
    Public Function IsNewerVersion(ByVal WebVersion As String, ByVal CurrentVersion As String) As Boolean
        Dim Web As Version = Nothing, Current As Version = Nothing
        If Version.TryParse(WebVersion, Web) AndAlso Version.TryParse(CurrentVersion, Current) Then
            Return Web > Current
        End If
        Return WebVersion > CurrentVersion
    End Function
End Module
