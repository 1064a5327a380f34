' Experiment constants and variables, the framework's settings and the settings file (INI form)
Module INISettings
    ''' <summary>
    ''' Bit flags combined with Or, so one entry can carry several: vfNumeric Or vfHasMin Or
    ''' vfHasMax is 1 + 2 + 4 = 7.
    ''' </summary>
    <Flags> Enum VariableFlags
        vfNumeric = 1
        vfHasMin = 2
        vfHasMax = 4
        vfString = 8
        vfReal = 16
        vfAzimuth = 32
        vfInteger = 64
        vfFilename = 128
    End Enum

    ''' <summary>
    ''' A constant holds one value: Start copies varDefault into varValue, and LoadSettings
    ''' overwrites varValue with the file's text, so after loading it holds a String whatever type
    ''' the default had.
    ''' </summary>
    Structure ExpConstant
        Dim szName, szDescription, szUnit As String
        Dim Flags As VariableFlags
        Dim dMin, dMax As Double
        Dim varDefault, varValue As Object
    End Structure

    ''' <summary>
    ''' A variable holds a list of values: Start splits szDefault at ";" into varValue, and
    ''' SaveSettings joins varValue back with ";".
    ''' </summary>
    Structure ExpVariable
        Dim szName, szDescription, szUnit As String
        Dim Flags As VariableFlags
        Dim dMin, dMax As Double
        Dim szDefault As String
        Dim varValue() As String
    End Structure

    ''' <summary>
    ''' Both arrays may stay Nothing; every loop over them goes through GetUbound, which then gives
    ''' -1, so those loops run zero times.
    ''' </summary>
    Public gconstExp() As ExpConstant
    Public gvarExp() As ExpVariable
    Public glExpType As Integer
    ' Breaks and visual cues of a stimulation in ms
    Public glPreStimBreak As Integer = 500, glInterStimBreak As Integer = 500
    Public glPreStimVisu As Integer = 100, glPostStimVisu As Integer = 100
    Public gblnExpOnTop As Boolean
    Public gszSettingFileName As String = ""
    ' The output device
    Public gszOutputHost As String = "localhost", glOutputPort As Integer = 9000

    ' A ";"-separated list; no entry for ""
    Function SplitList(ByVal szList As String) As String()
        ' Split of "" would give one empty entry, so the empty list is returned here instead;
        ' "a;b" gives two entries, "a;;b" three with an empty middle one.
        If Len(szList) = 0 Then Return New String() {}
        Return Split(szList, ";")
    End Function

    ''' <summary>
    ''' Writes the whole state in the sections LoadSettings reads, replacing any existing file;
    ''' returns "" or the exception's message, and records szFile as the current settings file only
    ''' on success.
    ''' </summary>
    Function SaveSettings(ByVal szFile As String) As String
        Dim i As Integer
        Try
            Using sw As New IO.StreamWriter(szFile)
                sw.WriteLine("[Settings]")
                sw.WriteLine("ExpType=" & glExpType)
                sw.WriteLine("PreStimBreak=" & glPreStimBreak)
                sw.WriteLine("InterStimBreak=" & glInterStimBreak)
                sw.WriteLine("PreStimVisu=" & glPreStimVisu)
                sw.WriteLine("PostStimVisu=" & glPostStimVisu)
                ' A Boolean is written as "True" or "False", which LoadSettings converts back on
                ' assignment.
                sw.WriteLine("ExpOnTop=" & gblnExpOnTop)
                sw.WriteLine("WorkDir=" & STIM.WorkDir)
                sw.WriteLine("OutputHost=" & gszOutputHost)
                sw.WriteLine("OutputPort=" & glOutputPort)
                sw.WriteLine("[DataDirectories]")
                For i = 0 To gszDirName.Count - 1
                    ' Each directory is written under its name, so LoadSettings can match it back
                    ' to an entry added by AddDir.
                    sw.WriteLine(gszDirName(i) & "=" & DataDirectory.Path(i))
                Next
                sw.WriteLine("[Constants]")
                For i = 0 To GetUbound(gconstExp)
                    sw.WriteLine(gconstExp(i).szName & "=" & gconstExp(i).varValue)
                Next
                sw.WriteLine("[Variables]")
                For i = 0 To GetUbound(gvarExp)
                    ' Join gives "" for an empty list, which SplitList reads back as an empty
                    ' list, so empty lists survive a save and load.
                    sw.WriteLine(gvarExp(i).szName & "=" & Join(gvarExp(i).varValue, ";"))
                Next
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        gszSettingFileName = szFile
        Return ""
    End Function

    ' Reads a settings file; values are found by name, unknown names are ignored
    Function LoadSettings(ByVal szFile As String) As String
        ' szSection keeps the last header line seen; lines before any header match no Case below
        ' and are skipped.
        Dim szSection As String = "", szKey, szValue As String
        Dim i, l As Integer
        Try
            For Each szLine As String In IO.File.ReadAllLines(szFile)
                ' Only the first "=" splits the line, so a value may hold more: "WorkDir=C:\a=b"
                ' gives key "WorkDir" and value "C:\a=b".
                l = InStr(szLine, "=")
                ' A header is any line starting with "[", compared whole below, so "[Settings] "
                ' with a trailing space matches no section; lines with neither "[" nor "=" are
                ' ignored.
                If Left(szLine, 1) = "[" Then
                    szSection = szLine
                ElseIf l > 0 Then
                    szKey = Left(szLine, l - 1)
                    szValue = Mid(szLine, l + 1)
                    Select Case szSection
                        Case "[Settings]"
                            Select Case szKey
                                ' The text is converted to the field's type on assignment; a
                                ' non-numeric value throws, ending the loop through the Catch with
                                ' earlier lines already applied and gszSettingFileName unchanged.
                                Case "ExpType" : glExpType = szValue
                                Case "PreStimBreak" : glPreStimBreak = szValue
                                Case "InterStimBreak" : glInterStimBreak = szValue
                                Case "PreStimVisu" : glPreStimVisu = szValue
                                Case "PostStimVisu" : glPostStimVisu = szValue
                                Case "ExpOnTop" : gblnExpOnTop = szValue
                                Case "WorkDir" : STIM.WorkDir = szValue
                                Case "OutputHost" : gszOutputHost = szValue
                                Case "OutputPort" : glOutputPort = szValue
                            End Select
                        Case "[DataDirectories]"
                            ' Only directories already added through AddDir receive a path;
                            ' List.IndexOf matches names case-sensitively, and unknown names are
                            ' skipped.
                            i = gszDirName.IndexOf(szKey)
                            If i >= 0 Then DataDirectory.Path(i) = szValue
                        Case "[Constants]"
                            For i = 0 To GetUbound(gconstExp)
                                ' The loop does not stop at a match, so every constant of that
                                ' name receives the value, kept as a String.
                                If gconstExp(i).szName = szKey Then gconstExp(i).varValue = szValue
                            Next
                        Case "[Variables]"
                            For i = 0 To GetUbound(gvarExp)
                                If gvarExp(i).szName = szKey Then gvarExp(i).varValue = SplitList(szValue)
                            Next
                    End Select
                End If
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        ' Reached only when the whole file was read without an exception.
        gszSettingFileName = szFile
        Return ""
    End Function
End Module
