' Framework internals: global state, the program's start, timing and the MATLAB link.
Module FWintern
    Public ItemList As clsItemList
    Public gszExpTypeNames(0), gszExpRequestText(0), gszExpResponseNames(0) As String
    Public glExpAFC(0), glExpIFC(0), glExpMode(0) As Integer
    Public gblnCancel, gblnConnectLeft, gblnConnectRight, gblnSettingsForm, gblnOutputStable As Boolean

    Structure RECT
        Dim Left, Top, Width, Height As Integer
    End Structure

    Private mobjMatlab As Object

    Sub Main()
        Dim szArgs() As String = Environment.GetCommandLineArgs()
        If szArgs.Length > 1 Then Start(szArgs(1)) Else Start("")
        Application.Run(frmMain)
    End Sub

    ' Start sequence: item list, experiment definitions, default values, settings file
    Sub Start(ByVal szSettingFile As String)
        Dim i As Integer
        If ItemList Is Nothing Then ItemList = New clsItemList(frmMain.grdItemList)
        Events.OnLoad()
        For i = 0 To GetUbound(gconstExp)
            gconstExp(i).varValue = gconstExp(i).varDefault
        Next
        For i = 0 To GetUbound(gvarExp)
            gvarExp(i).varValue = SplitList(gvarExp(i).szDefault)
        Next
        If Len(szSettingFile) Then
            Dim szErr As String = LoadSettings(szSettingFile)
            If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical, "Open settings")
        End If
    End Sub

    ' Upper bound of an array, -1 for Nothing or an empty array
    Function GetUbound(ByVal var As Array) As Integer
        If var Is Nothing Then Return -1
        Return var.GetUpperBound(0)
    End Function

    ' Waits until lMs after the reference HP, then sets HP to now. True when cancelled.
    Function WaitHP(ByRef HP As Long, ByVal lMs As Integer) As Boolean
        Do While lMs > 0 And Not gblnCancel And (Stopwatch.GetTimestamp - HP) * 1000 \ Stopwatch.Frequency < lMs
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        HP = Stopwatch.GetTimestamp
        Return gblnCancel
    End Function

    Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return IO.File.Exists(STIM.WorkDir & "\" & szName & ".wav")
    End Function

    ' Signal defaults of an output channel; the output device takes none, so they are not kept
    Sub SignalDefault(ByVal lChannel As Integer, ByVal ParamArray varPar() As Object)
    End Sub

    ' Executes a MATLAB command; returns "" or MATLAB's error text
    Function Matlab(ByVal szCmd As String) As String
        Try
            If mobjMatlab Is Nothing Then mobjMatlab = CreateObject("Matlab.Application")
            Return mobjMatlab.Execute(szCmd)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Function MatlabGetRealMatrix2(ByVal szName As String, ByRef dData(,) As Double) As String
        Dim dImag(,) As Double = Nothing
        Try
            If mobjMatlab Is Nothing Then mobjMatlab = CreateObject("Matlab.Application")
            mobjMatlab.GetFullMatrix(szName, "base", dData, dImag)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Module
