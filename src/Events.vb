''' <summary>
''' Runs a three-interval binaural listening experiment through event handlers that the framework
''' calls. OnLoad registers the experiment type, data directories, item-list columns, constants and
''' variables. OnCreateItemList then expands the variable lists into one row per parameter
''' combination in FWintern.ItemList. Each row is presented as three intervals, one of which carries
''' the target on the channel named in its Channel column. OnStimulateSelected (also looped by
''' OnStimulateAll) presents them without interaction, and OnStartExperiment adds subject screens,
''' responses and feedback. Both build files through CreateStimFiles, rove each interval's level
''' from the Amplitude and Level Roving constants, and set both DAC volumes to zero before and after
''' stimulating.
''' </summary>
Module Events
    '*********************************************************************************************************
    '*   EVENT PROCEDURES CALLED BY FRAMEWORK
    '*********************************************************************************************************
    Sub OnLoad()

        ' Set fixed experiment types
        gszExpTypeNames(0) = "Binaural 3 Int." ' Set a name for the experiment type
        ' Only experiment type 0 is defined. OnExpShow reads glExpAFC, glExpIFC and glExpMode by
        ' type index, and its response arrays write indices 0 to 2, which matches the value 3
        ' here.
        glExpAFC(0) = 3 ' Set number of responses for this experiment type
        glExpIFC(0) = 3
        glExpMode(0) = 3
        gszExpRequestText(0) = "Welcher Ton war anders?" ' Set text that is shown when experiment form is loaded
        ' OnExpShow splits this string on ';' and passes the names to the response buttons in
        ' order, so button 0 gets the first name.
        gszExpResponseNames(0) = "Eins;Zwei;Drei" ' Set button text for responses, pass as semicolon separated string

        ' Set fixed data directories
        DataDirectory.AddDir("Sound files", "P:\Projects\HRTF_measurement\HRTF-TOA\Experiments\Audio")
        ' The HRTF Set variable's description refers to this 'HRTF set' directory as the base for
        ' its relative file names.
        DataDirectory.AddDir("HRTF Set files", "P:\Projects\HRTF_measurement\Database\Measurements")

        ' OnCreateItemList and the stimulation routines read and write these columns by name
        ' (INDEX, SOUND, AZIMUTH, ELEVATION, CHANNEL, HRTF SET, dTOA, ORDER, AMP, RESPONSE, ACTUAL
        ' AMP), so renaming a column means changing those lookups too.
        With FWintern.ItemList  ' Create item list columns here
            .Reset()
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger)
            .AddCol("Sound", clsItemList.ItemListFlags.ifString)
            .AddCol("Amp", clsItemList.ItemListFlags.ifNumeric)
            .AddCol("Azimuth", clsItemList.ItemListFlags.ifString)
            .AddCol("Elevation", clsItemList.ItemListFlags.ifString)
            ' Stored as the text "0" or "1". The stimulation routines compare against exactly
            ' these strings to decide which ear gets the target.
            .AddCol("Channel", clsItemList.ItemListFlags.ifSelection Or clsItemList.ItemListFlags.ifDescription Or clsItemList.ItemListFlags.ifCopyable, , 0, 2) ' Selection with description, copyable
            .AddCol("HRTF Set", clsItemList.ItemListFlags.ifFilename Or clsItemList.ItemListFlags.ifCopyable, "*.mat") ' Append copy flag, add mask to filter ".mat"
            .AddCol("dTOA", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifDuration) ' Add duration flags (GUI shows duration, but returns # of samples per sample rate)
            ' Holds 0, 1 or 2. The interval whose index equals this value plays the target, and
            ' the others play references.
            .AddCol("Order", clsItemList.ItemListFlags.ifInteger) 'target stimulus (specifies interval of target stimulus)
            ' OnStartExperiment fills this with the subject's answer and compares it with Order
            ' for feedback.
            .AddCol("Response", clsItemList.ItemListFlags.ifInteger)
            .AddCol("File 0", clsItemList.ItemListFlags.ifString)
            .AddCol("File 1", clsItemList.ItemListFlags.ifString)
            .AddCol("File 2", clsItemList.ItemListFlags.ifString)
            .AddCol("TOA", clsItemList.ItemListFlags.ifNumeric)
            ' Holds the three roved levels of the last presentation joined by '/'. For example,
            ' with Amplitude 80 and roving 0.5 it could hold 79.8/80.3/80.1.
            .AddCol("Actual Amp", clsItemList.ItemListFlags.ifNumeric)
            .AddCol("Description", clsItemList.ItemListFlags.ifString)
        End With

        ' --------------------------------------------------------------------
        '   PREDEFINED EXPERIMENT CONSTANTS AND VARIABLES
        ' --------------------------------------------------------------------
        ReDim INISettings.gconstExp(1)
        ' Entry 0 of the two constants (ReDim (1) gives indices 0 and 1). OnCreateItemList copies
        ' its value into every row's Amp column, and the stimulation routines use it as the centre
        ' level.
        With INISettings.gconstExp(0)
            .szName = "Amplitude"
            .szDescription = "Sets the amplitude in dB FS (100: Full scale, 0: Silence)."
            .szUnit = "dB FS"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfHasMin Or VariableFlags.vfHasMax
            .dMin = 0
            .dMax = 100
            .varDefault = "80"
        End With

        ' The roving is applied per interval around the row's Amp. With the default 0.5 and
        ' Amplitude 80, every interval's level falls between 79.5 and 80.5.
        With INISettings.gconstExp(1)
            .szName = "Level Roving"
            .szDescription = "Sets the +/- amplitude roving " & _
                             "(min level: [Amplitude-Level Roving], max level: [Amplitude+Level Roving])."
            .szUnit = "+/- dB"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfHasMin Or VariableFlags.vfHasMax
            .dMin = 0
            .dMax = 100
            .varDefault = "0.5"
        End With

        ' Seven variables, indices 0 to 6, read by fixed position in OnCreateItemList (0 sound, 1
        ' azimuth, 2 elevation, 3 channel, 4 HRTF set, 5 dTOA, 6 order). Reordering them changes
        ' what that code builds.
        ReDim INISettings.gvarExp(6)
        With INISettings.gvarExp(0)
            .szName = "Sound File/Folder"
            .szDescription = "Choose the sound files in WAV file directory OR set a subdirectory " & _
                             "to get a randomized sound file from a subdirectory (subdirectory must end with '\'!)." & vbCrLf & vbCrLf & _
                             "If you use 'CTHRTF' instead of a file/folder name a complex tone is generated " & _
                             "depending on the subject's HRTF."
            .Flags = VariableFlags.vfString
            ' Four default entries, so every other parameter combination appears once per sound.
            .szDefault = "gaussiannoise300ms.wav;NBgaussiannoise300ms.wav;CT50-1500Hz.wav;CTHRTF" 'ct50..1500Hz is just a test stimulus
        End With
        With INISettings.gvarExp(1)
            .szName = "Azimuth"
            .szDescription = "List of all azimuths."
            .szUnit = "degrees"
            ' Paired with the elevation list by position: azimuth k uses elevation k. The nine
            ' defaults here and under Elevation therefore describe nine directions.
            .szDefault = "0;30;330;45;315;90;270;55;125"
            .Flags = VariableFlags.vfReal Or VariableFlags.vfHasMin Or VariableFlags.vfHasMax Or VariableFlags.vfAzimuth
            .dMin = 0
            .dMax = 360
        End With
        With INISettings.gvarExp(2)
            .szName = "Elevation"
            .szDescription = "List of all elevations."
            .szUnit = "degrees"
            ' Must have at least as many entries as Azimuth, which OnCreateItemList checks.
            ' Entries beyond the azimuth count are never read.
            .szDefault = "0;0;0;0;0;0;0;30;30"
            .Flags = VariableFlags.vfReal Or VariableFlags.vfHasMin Or VariableFlags.vfHasMax
            .dMin = -180
            .dMax = 360
        End With
        With INISettings.gvarExp(3)
            .szName = "Channel"
            .szDescription = "Which channel to play the target stimulus. (0: Left, 1: Right)"
            ' Both channels by default, which doubles the item count.
            .szDefault = "0;1"
            .Flags = clsItemList.ItemListFlags.ifSelection Or clsItemList.ItemListFlags.ifDescription Or clsItemList.ItemListFlags.ifCopyable ' Set selection list as description
            .dMin = 0
            .dMax = 1
        End With
        With INISettings.gvarExp(4)
            .szName = "HRTF Set"
            .szDescription = "Sets the file name of a HRTF set. The absolute path is given by the 'HRTF set' data directory"
            .Flags = VariableFlags.vfString Or VariableFlags.vfFilename
            .szDefault = "hrtf_M_hrtf 256 exp.mat"
            .szUnit = "*.mat"  ' Set file mask in unit field
        End With
        With INISettings.gvarExp(5)
            .szName = "dTOA"
            .szDescription = "List of all Delta TOAs."
            ' Nine offsets by default, each copied as text into the row's dTOA column.
            .szDefault = "-4;-3;-2;-1;0;1;2;3;4"
            .Flags = VariableFlags.vfInteger
            .szUnit = "samples"
        End With
        With INISettings.gvarExp(6)
            .szName = "Order"
            .szDescription = "Set interval with target stimulus (0, 1, 2)"
            ' All three target positions by default, so every other combination is presented with
            ' the target in each interval.
            .szDefault = "0;1;2"
            .Flags = VariableFlags.vfInteger
            .dMin = 0
            .dMax = 2
        End With

        ' --------------------------------------------------------------------
        '   Signal definition for plot routine
        ' --------------------------------------------------------------------
        SignalDefault(0, 10, 30, 25, 125, 0, 0, 21)
        ' Signal 1 gets the same plot parameters as signal 0 on the previous line.
        SignalDefault(1, 10, 30, 25, 125, 0, 0, 21)

        ' --------------------------------------------------------------------
        '   Result Calculation List
        ' --------------------------------------------------------------------
        With frmMain    ' Entries that should appear in the Results Calculation window
            ' Three semicolon-separated entries, listed in this order in the Results Calculation
            ' window.
            .SetResultList("Show Results Table" & _
                           ";Plot Results (All items)" & _
                           ";Plot Results (Selected items only)")
        End With

        ' --------------------------------------------------------------------
        '   Callbacks 
        ' --------------------------------------------------------------------
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        ' Together with the line above, these register the EventsSettings handlers for the
        ' settings form's set, load, change and experiment-type events.
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)

    End Sub

    ' Initialization of the experiment window
    Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = frmExp.EXPFLAGS.EXP_NONE)
        Dim lResp() As Integer
        Dim szErr As String

        ' Init configures the form for the type's mode, response count and interval count. A
        ' non-empty return is an error message, which is shown, and the window is then not shown.
        szErr = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Update response buttons
        Dim sNames() As String = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(sNames, Nothing, Nothing, Nothing) 'ONLY PASS names if changed since these functions update all IFC buttons
        ' Indices 0 to 2 are written below, so the type's AFC count must be at least 3 or these
        ' assignments go out of range.
        ReDim lResp(glExpAFC(lType) - 1)
        lResp(0) = 0
        lResp(1) = 1
        lResp(2) = 2
        ' Maps button k to response value k, which OnStartExperiment later compares with the Order
        ' column.
        frmExp.SetResponseButtons(lResp, 6, 6)
        ' Response keys: left, down and right arrow; up arrow as break key
        ReDim lResp(glExpAFC(lType) - 1)
        lResp(0) = Keys.Left
        lResp(1) = Keys.Down
        lResp(2) = Keys.Right
        frmExp.SetResponseKeys(lResp, Keys.Up, Keys.Up)

        ' The request text comes from the experiment type currently selected in INISettings, not
        ' from the lType argument.
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Black)
        frmExp.Show()
        ' Size and position are applied after Show, using the rectangle supplied by the caller.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    ''' <summary>
    ''' Validates the variable and constant lists, then fills FWintern.ItemList with one row per
    ''' combination of sound, dTOA, channel, azimuth/elevation pair, HRTF set and order. Returns 0
    ''' on success, or 1 after showing every problem found in one message box.
    ''' </summary>
    Function OnCreateItemList() As Integer

        Dim i As Integer        ' item counter

        'Stimulus Parameter
        Dim idxSound As Integer
        Dim idxToa As Integer
        Dim idxChan As Integer
        Dim idxAz As Integer
        Dim idxHRTF As Integer
        Dim idxOrder As Integer

        Dim szError As String

        szError = ""

        ' GetUbound returns -1 for an empty list. Each check appends its own line, so the user
        ' sees all missing settings at once rather than only the first.
        If GetUbound(INISettings.gvarExp(0).varValue) = -1 Then szError = szError & vbCrLf & "No sound file defined! (Settings -> Variables -> Sound File/Folder)"

        If GetUbound(INISettings.gvarExp(1).varValue) = -1 Then szError = szError & vbCrLf & "No azimuth defined! (Settings -> Variables -> Azimuth)"
        If GetUbound(INISettings.gvarExp(2).varValue) = -1 Then szError = szError & vbCrLf & "No elevation defined! (Settings -> Variables -> Elevation)"
        ' Elevation is indexed with the azimuth counter below, so a shorter elevation list would
        ' run out of range. An empty list is already reported by the previous check and is
        ' excluded here by the > -1 test.
        If GetUbound(INISettings.gvarExp(2).varValue) > -1 And GetUbound(INISettings.gvarExp(2).varValue) < GetUbound(INISettings.gvarExp(1).varValue) Then szError = szError & vbCrLf & "Fewer elevations than azimuths defined! (Settings -> Variables -> Elevation)"
        If GetUbound(INISettings.gvarExp(3).varValue) = -1 Then szError = szError & vbCrLf & "No channel defined! (Settings -> Variables -> Channel)"

        If GetUbound(INISettings.gvarExp(4).varValue) = -1 Then szError = szError & vbCrLf & "No HRTF set defined! (Settings -> Variables -> HRTF Set)"

        If GetUbound(INISettings.gvarExp(5).varValue) = -1 Then szError = szError & vbCrLf & "No dTOA defined! (Settings -> Variables -> dTOA)"
        If GetUbound(INISettings.gvarExp(6).varValue) = -1 Then szError = szError & vbCrLf & "No order defined! (Settings -> Variables -> Order)"

        ' Both constants must be non-empty: Amp is copied from the first, and the roving
        ' calculation reads the second.
        If INISettings.gconstExp(0).varValue = Nothing OrElse INISettings.gconstExp(0).varValue.ToString = "" Then szError = szError & vbCrLf & "No amplitude defined! (Settings -> Constants -> Amplitude)"
        If INISettings.gconstExp(1).varValue = Nothing OrElse INISettings.gconstExp(1).varValue.ToString = "" Then szError = szError & vbCrLf & "No level roving defined! (Settings -> Constants -> Level Roving)"

        If szError <> "" Then
            szError = "Item list could not be created!" & vbCrLf & szError
            GoTo PROC_ERR
        End If

        ' Set the correct number of total items 
        With FWintern.ItemList
            ' Product of the list lengths, leaving out elevation because it is paired with
            ' azimuth. With the defaults: 4 sounds x 9 azimuths x 2 channels x 1 HRTF set x 9
            ' dTOAs x 3 orders = 1944 rows.
            .ItemCount = INISettings.gvarExp(0).varValue.Length * INISettings.gvarExp(1).varValue.Length * INISettings.gvarExp(3).varValue.Length * INISettings.gvarExp(4).varValue.Length * INISettings.gvarExp(5).varValue.Length * INISettings.gvarExp(6).varValue.Length
        End With

        ' Creates all combinations of all stimulus parameters
        i = 0

        ' Sound is the outermost loop and order the innermost. With the defaults, rows 1 to 3
        ' differ only in Order, and Sound changes every 486 rows (1944 / 4).
        For idxSound = 0 To INISettings.gvarExp(0).varValue.Length - 1
            For idxToa = 0 To INISettings.gvarExp(5).varValue.Length - 1
                For idxChan = 0 To INISettings.gvarExp(3).varValue.Length - 1
                    For idxAz = 0 To INISettings.gvarExp(1).varValue.Length - 1 ' Azimuth & Elevation are the same for each subject
                        For idxHRTF = 0 To INISettings.gvarExp(4).varValue.Length - 1 ' For every subject...
                            For idxOrder = 0 To INISettings.gvarExp(6).varValue.Length - 1
                                With FWintern.ItemList
                                    ' INDEX is 1-based, while i, the row position, is 0-based.
                                    .Item(i, "INDEX") = TStr(i + 1)
                                    .Item(i, "SOUND") = INISettings.gvarExp(0).varValue(idxSound).ToString   ' Soundfile    
                                    .Item(i, "AZIMUTH") = INISettings.gvarExp(1).varValue(idxAz).ToString
                                    ' Uses idxAz rather than its own counter, so each azimuth is
                                    ' paired with the elevation at the same position.
                                    .Item(i, "ELEVATION") = INISettings.gvarExp(2).varValue(idxAz).ToString
                                    .Item(i, "CHANNEL") = INISettings.gvarExp(3).varValue(idxChan).ToString
                                    .Item(i, "HRTF SET") = INISettings.gvarExp(4).varValue(idxHRTF).ToString
                                    .Item(i, "dTOA") = INISettings.gvarExp(5).varValue(idxToa).ToString
                                    .Item(i, "ORDER") = INISettings.gvarExp(6).varValue(idxOrder).ToString
                                    ' Every row gets the same base amplitude. The per-interval
                                    ' roving is applied only at stimulation time.
                                    .Item(i, "AMP") = INISettings.gconstExp(0).varValue.ToString

                                    i += 1
                                End With
                            Next
                        Next
                    Next
                Next
            Next
        Next

        ' Finally fix the column widths
        With FWintern.ItemList
            .SetOptimalColWidth()
        End With

        OnCreateItemList = 0
        Exit Function

        ' Error handling
PROC_ERR:
        ' Reached only from the validation block. szError already starts with the "Item list could
        ' not be created!" header.
        MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")
        OnCreateItemList = 1
    End Function 'OnCreateItemList()

    ''' <summary>
    ''' Plays the three intervals of row lRow without subject interaction. Returns an empty string
    ''' on success or cancel, and the prefixed error text otherwise. lTO is returned holding the
    ''' timeout of the last interval loaded.
    ''' </summary>
    Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim HP1 As Long
        Dim szErr As String
        ' Three slots per array, one per interval, all filled by CreateStimFiles for the given
        ' row.
        Dim szLeftRef(2), szLeftTarget(2), szRightRef(2), szRightTarget(2) As String ' Reference and target files of the three intervals
        Dim lOrder As Integer
        Dim dAmp As Double
        Dim i As Integer

        ' Reset all amplitudes to zero
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)

        ' The target arrays are read only for the interval chosen by Order. The reference arrays
        ' supply the other ear, or both ears in non-target intervals.
        With FWintern.ItemList
            ' --------------------------------------------------------------------
            ' Create the stimulus files
            ' --------------------------------------------------------------------
            ' If something goes wrong here you do not need to clean up any sockets or files
            ' since this procedure was not yet called... Simply exit the procedure with the error:
            szErr = CreateStimFiles(lRow, szLeftRef, szRightRef, szLeftTarget, szRightTarget)
            If szErr <> "" Then
                szErr = "Stimulation files could not be created!" & vbCrLf & vbCrLf & szErr
                GoTo SHOW_ERR
            End If

            ' Order is stored as text and converted to an integer here. The loop index i equal to
            ' it carries the target.
            lOrder = .Item(lRow, "ORDER") 'target stimulus

            System.Windows.Forms.Application.DoEvents() ' Exit for multitasking
            ' WaitHP(HP1, 0) resets the timer, and the later call waits glPreStimBreak from that
            ' point. A True result leaves through PROC_EXIT, playing nothing and reporting no
            ' error.
            WaitHP(HP1, 0)
            If gblnCancel = True Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo PROC_EXIT
            Else
                If WaitHP(HP1, glPreStimBreak) Then GoTo PROC_EXIT
            End If

            System.Windows.Forms.Application.DoEvents() ' Exit for multitasking


            ' --------------------------------------------------------------------
            ' Stimulate the three sounds
            ' --------------------------------------------------------------------
            For i = 0 To 2
                If gblnCancel = True Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo PROC_EXIT
                End If

                'generate random amplitude value 
                Randomize()
                ' Level in dB is Amp plus Int((200r+1)*Rnd - 100r)/100, where r is Level Roving.
                ' For r = 0.5 the integer is one of -50..50, each equally likely, giving Amp ± 0.5
                ' in 0.01 dB steps. For r = 0 it is always 0. Randomize reseeds before every draw.
                dAmp = Val(.Item(lRow, "AMP")) + CInt(Int((Val(INISettings.gconstExp(1).varValue) * 200 + 1) * Rnd() - 100 * Val(INISettings.gconstExp(1).varValue))) / 100
                'set amplitude
                Output.Send("/DAC/SetVol/0", dAmp)
                ' Both DAC channels get the same level, so the rove shifts target and reference
                ' ears together.
                Output.Send("/DAC/SetVol/1", dAmp)
                'actual amp
                If i = 0 Then
                    ' The first interval overwrites the previous run's value, and later intervals
                    ' append with '/'. A full run therefore leaves three levels.
                    .Item(lRow, "ACTUAL AMP") = TStr(dAmp)
                Else
                    .Item(lRow, "ACTUAL AMP") = .Item(lRow, "ACTUAL AMP") & "/" & TStr(dAmp)
                End If

                'stimulation
                If i = lOrder Then 'load target stimulus
                    ' Channel "0" pairs the left target with the right reference, and "1" pairs
                    ' the left reference with the right target. In the status text, [T R], [R T]
                    ' and [R R] mark where the target sits.
                    If .Item(lRow, "CHANNEL") = "0" Then 'target stimulus left
                        szErr = Output.LoadStimulationFile(szLeftTarget(i), szRightRef(i), 0, 0)
                        frmMain.SetStatus("Stimulating item " & lRow + 1 & " (" & i + 1 & "/3) [T R]: " & szLeftTarget(i) & "/" & szRightRef(i) & " - Please wait...")
                    ElseIf .Item(lRow, "CHANNEL") = "1" Then 'target stimulus right
                        szErr = Output.LoadStimulationFile(szLeftRef(i), szRightTarget(i), 0, 0)
                        frmMain.SetStatus("Stimulating item " & lRow + 1 & " (" & i + 1 & "/3) [R T]: " & szLeftRef(i) & "/" & szRightTarget(i) & " - Please wait...")
                    End If
                Else 'load reference stimulus
                    szErr = Output.LoadStimulationFile(szLeftRef(i), szRightRef(i), 0, 0)
                    frmMain.SetStatus("Stimulating item " & lRow + 1 & " (" & i + 1 & "/3) [R R]: " & szLeftRef(i) & "/" & szRightRef(i) & " - Please wait...")
                End If

                ' The timeout is three times the left reference file's duration. It is handed to
                ' WaitForReady below and returned through the ByRef lTO.
                lTO = 3 * Output.GetStimulusDuration(szLeftRef(i)) ' Determine the current stimulus duration here

                ' The load error is checked only after lTO is set, so lTO is updated even when
                ' loading fails.
                If Len(szErr) Then GoTo SHOW_ERR
                If gblnCancel = True Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo PROC_EXIT
                End If

                ' Starts playback and then waits up to lTO for it to finish. An error text from
                ' either step ends the run at SHOW_ERR.
                szErr = Output.StartStimulation()
                If Len(szErr) Then GoTo SHOW_ERR
                szErr = Output.WaitForReady(lTO, 0)

                If Len(szErr) Then GoTo SHOW_ERR
                If gblnCancel = True Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo PROC_EXIT
                End If

                ' Check for interstim interval
                If i < 2 Then
                    ' No break follows the third interval. The gap of glInterStimBreak is measured
                    ' from this reset.
                    WaitHP(HP1, 0)
                    If WaitHP(HP1, glInterStimBreak) Then GoTo PROC_EXIT
                End If
                System.Windows.Forms.Application.DoEvents() ' Exit for multitasking
            Next i

        End With

' Normal and cancel exit: volumes return to zero and an empty string is returned, so callers see
' no error.
PROC_EXIT:
        ' Reset all amplitudes to zero
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        OnStimulateSelected = ""
        Exit Function

' The error exit also zeroes both volumes, and returns the same prefixed text it shows in the
' status bar.
SHOW_ERR:
        ' Reset all amplitudes to zero
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        frmMain.SetStatus("Stimulate Selected Item: " & szErr)
        OnStimulateSelected = "Stimulate Selected Item: " & szErr
    End Function 'OnStimulateSelected

    ' Experiment flow : wait for the subject, present three intervals,
    '                   get the response and show the feedback
    Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim HP1 As Long
        Dim szErr As String
        Dim szLeftRef(2), szLeftTarget(2), szRightRef(2), szRightTarget(2) As String ' Reference and target files of the three intervals
        Dim lOrder As Integer, lResp As Integer
        Dim dAmp As Double
        Dim lTO As Integer

        ' Volumes are zeroed before any screen changes, so the run starts silent.
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)

        With frmExp
            .SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Black)
            .ShowBlankScreen(gblnExpOnTop)
            .DisableResponse()
            .ShowStartScreen() ' Show the start screen (when subject pressed continue)
            .SetProgress(0, "")
        End With

        frmMain.SetProgressbar(0)

        ' Reset output lights
        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)

        System.Windows.Forms.Application.DoEvents() ' Exit for multitasking

        ' Rows are processed starting at the list's current ItemIndex. NextItem(-1) advances at
        ' the end of each pass until it returns True.
        With FWintern.ItemList

            Do

                frmMain.SetStatus("Waiting for subject...")

                frmExp.EnableResponse(False)
                ' Reset to -1 so an earlier value cannot end the wait loop at once.
                lResp = -1
                ' Polls the form between DoEvents calls. Only codes 256, 257 or 258, or
                ' gblnCancel, end the wait, and 258 is then handled like a cancel.
                Do
                    System.Windows.Forms.Application.DoEvents()
                    frmExp.GetResponse(lResp)
                Loop Until lResp = 256 Or lResp = 258 Or lResp = 257 Or gblnCancel = True

                frmExp.DisableResponse()
                If gblnCancel = True Then GoTo PROC_CANCEL
                If lResp = 258 Then GoTo PROC_CANCEL
                WaitHP(HP1, 0) ' Reset the waiting HP

                frmExp.ShowStimScreen(256, 0) ' Black screen
                ' The target position of the current row, read once before its three intervals.
                lOrder = .Item(.ItemIndex, "ORDER")

                ' Marked as Processing before its files are built. This method does not change the
                ' status again.
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                ' --------------------------------------------------------------------
                ' Create the stimulus files
                ' --------------------------------------------------------------------
                ' If something goes wrong here you do not need to clean up any sockets or files
                ' since this procedure was not yet called... Simply exit the procedure with the error:
                szErr = CreateStimFiles(.ItemIndex, szLeftRef, szRightRef, szLeftTarget, szRightTarget)
                If szErr <> "" Then
                    szErr = "Stimulation files could not be created!" & vbCrLf & vbCrLf & szErr
                    GoTo SHOW_ERR
                End If


                ' The pre-stimulus break runs from the reset above while the black screen is
                ' shown.
                If WaitHP(HP1, glPreStimBreak) Then GoTo PROC_CANCEL ' Show black screen


                ' lResp doubles as the interval counter here, and is set back to -1 before the
                ' response wait below.
                For lResp = 0 To 2
                    ' Screen k is shown, and glPreStimVisu elapses before interval k's sound is
                    ' loaded and started.
                    frmExp.ShowStimScreen(lResp, 0) ' Show proper AFC screen
                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking
                    If WaitHP(HP1, glPreStimVisu) Then GoTo PROC_CANCEL
                    'loading and creating stimulation files
                    If lResp = lOrder Then
                        If .Item(.ItemIndex, "CHANNEL") = "0" Then 'target stimulus left
                            szErr = Output.LoadStimulationFile(szLeftTarget(lResp), szRightRef(lResp), 0, 0)
                            frmMain.SetStatus("Stimulating item " & .ItemIndex + 1 & " (" & lResp + 1 & "/3) [T R]: " & szLeftTarget(lResp) & "/" & szRightRef(lResp) & " - Please wait...")
                        ElseIf .Item(.ItemIndex, "CHANNEL") = "1" Then 'target stimulus right
                            szErr = Output.LoadStimulationFile(szLeftRef(lResp), szRightTarget(lResp), 0, 0)
                            frmMain.SetStatus("Stimulating item " & .ItemIndex + 1 & " (" & lResp + 1 & "/3) [R T]: " & szLeftRef(lResp) & "/" & szRightTarget(lResp) & " - Please wait...")
                        End If
                    Else 'load reference stimulus
                        szErr = Output.LoadStimulationFile(szLeftRef(lResp), szRightRef(lResp), 0, 0)
                        frmMain.SetStatus("Stimulating item " & .ItemIndex + 1 & " (" & lResp + 1 & "/3) [R R]: " & szLeftRef(lResp) & "/" & szRightRef(lResp) & " - Please wait...")
                    End If

                    ' Same three-times-duration timeout as in OnStimulateSelected, taken from the
                    ' left reference file.
                    lTO = 3 * Output.GetStimulusDuration(szLeftRef(lResp)) ' Determine the current stimulus duration here

                    If Len(szErr) Then GoTo SHOW_ERR

                    If gblnCancel = True Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo PROC_EXIT
                    End If

                    'generate random amplitude value 
                    Randomize()
                    ' Same roving formula as in OnStimulateSelected. Here the level is sent after
                    ' the file is loaded but before StartStimulation.
                    dAmp = Val(.Item(.ItemIndex, "AMP")) + CInt(Int((Val(INISettings.gconstExp(1).varValue) * 200 + 1) * Rnd() - 100 * Val(INISettings.gconstExp(1).varValue))) / 100
                    'set amplitude
                    Output.Send("/DAC/SetVol/0", dAmp)
                    Output.Send("/DAC/SetVol/1", dAmp)
                    'actual amp
                    If lResp = 0 Then
                        .Item(.ItemIndex, "ACTUAL AMP") = TStr(dAmp)
                    Else
                        .Item(.ItemIndex, "ACTUAL AMP") = .Item(.ItemIndex, "ACTUAL AMP") & "/" & TStr(dAmp)
                    End If

                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking


                    szErr = Output.StartStimulation()
                    If Len(szErr) Then GoTo SHOW_ERR
                    szErr = Output.WaitForReady(lTO, 0)

                    If Len(szErr) Then GoTo SHOW_ERR

                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking

                    ' The interval screen stays up for glPostStimVisu after playback ends, and
                    ' only then does the black screen follow.
                    If WaitHP(HP1, glPostStimVisu) Then GoTo PROC_CANCEL

                    ' Show black screen
                    frmExp.ShowStimScreen(256, 0)

                    ' Allow GUI to refresh buttons etc.
                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking


                    ' Reset output lights
                    frmMain.SetOutputStatus(0, 0)
                    frmMain.SetOutputStatus(1, 0)

                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking

                    'amplitude
                    Output.Send("/DAC/SetVol/0", 0)
                    ' Volume returns to zero between intervals, so each interval stays silent
                    ' until its own roved level is sent.
                    Output.Send("/DAC/SetVol/1", 0)

                    System.Windows.Forms.Application.DoEvents() ' Exit for multitasking
                    If lResp < 2 Then
                        WaitHP(HP1, 0)
                        ' A True result here jumps to PROC_EXIT rather than PROC_CANCEL, so the
                        ' "Experiment canceled." status is not set.
                        If WaitHP(HP1, INISettings.glInterStimBreak) Then GoTo PROC_EXIT
                        System.Windows.Forms.Application.DoEvents() ' Exit for multitasking
                    End If
                Next lResp 'stimulus presentation

                ' Get the response
                lResp = -1
                frmExp.EnableResponse(False) ' Enable all buttons

                Do 'waiting for response
                    System.Windows.Forms.Application.DoEvents() ' Exit for breaking
                    frmExp.GetResponse(lResp) ' Get the response
                Loop Until lResp = 0 Or lResp = 1 Or lResp = 2 Or lResp = 3 Or lResp = 257 Or lResp = 258 Or gblnCancel = True

                frmExp.DisableResponse()
                If gblnCancel = True Then GoTo PROC_CANCEL ' Check if cancelled and perform a fast exit...
                If lResp = 258 Then GoTo PROC_CANCEL ' If stimulation was cancelled do not evaluate response...

                ' Which response
                .Item(.ItemIndex, "RESPONSE") = TStr(lResp)


                'LEDs and feedback
                frmExp.ShowHighlightedItem(lOrder, Drawing.Color.Blue)
                ' The true target interval is highlighted before the verdict. The answer counts as
                ' correct only when it equals Order, which the Order variable limits to 0..2, so
                ' codes 3 and 257 end the wait but never match.
                If lResp = lOrder Then
                    frmExp.ShowNextScreen("Richtig", Drawing.Color.DarkGreen)
                Else
                    frmExp.ShowNextScreen("Nicht richtig", Drawing.Color.Red)
                End If

                ' Display results...
                .SetOptimalColWidth()
                If Len(szErr) Then GoTo SHOW_ERR
            Loop Until .NextItem(-1)


            ' Reached only after NextItem reports that no further row remains.
            frmMain.SetStatus("Experiment finished.")
        End With

' Normal finish and the early exits that jump here return an empty string with both volumes at
' zero.
PROC_EXIT:
        'amplitude
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        OnStartExperiment = ""
        Exit Function

' Entered on code 258, on gblnCancel or on a True break wait. It returns an empty string, just
' like a normal finish.
PROC_CANCEL:
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        frmMain.SetStatus("Experiment canceled.")
        OnStartExperiment = ""
        Exit Function

' The status text uses the 'Stimulate Selected Item' prefix, while the return value uses
' 'Experiment Error'.
SHOW_ERR:
        'amplitude
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        frmMain.SetStatus("Stimulate Selected Item: " & szErr)
        OnStartExperiment = "Experiment Error: " & szErr
        Exit Function
    End Function 'OnStartExperiment


    '*********************************************************************************************************
    '*   ON SNAPSHOT 
    '*********************************************************************************************************
    Sub OnSnapshot()
    End Sub

    '*********************************************************************************************************
    '*   CONNECT & DISCONNECT & OUTPUT RESPONSE
    '*********************************************************************************************************
    Sub OnConnect()
        ' On connection both sides are flagged connected and both volumes are forced to zero. The
        ' settings form, if open, then refreshes its constants.
        gblnConnectLeft = True
        gblnConnectRight = True
        Output.Send("/DAC/SetVol/0", 0)
        Output.Send("/DAC/SetVol/1", 0)
        If gblnSettingsForm = True Then frmSettings.UpdateConstants()
    End Sub

    Sub OnDisconnect()
        ' Refreshes the constants only while the settings form is open.
        If gblnSettingsForm = True Then frmSettings.UpdateConstants()
    End Sub

    Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
        Dim lChannel As Integer, lValue As Integer, detector As String = Nothing
        ' SeparateCommand writes the detector name into the ByRef detector variable, and only
        ' 'MIDI' is handled.
        Call OSC.SeparateCommand(szCmd, detector)
        If detector = "MIDI" Then
            ' A MIDI message must carry exactly three arguments. Indices 1 and 2 are read as
            ' channel and value.
            If varArgs.Length <> 3 Then MsgBox("MIDI In: 3 parameters expected.") : Exit Sub
            lChannel = varArgs(1)
            lValue = varArgs(2)
        End If


    End Sub

    '*********************************************************************************************************
    '*   OTHER EXPERIMENT SPECIFIC FUNCTIONS
    '*********************************************************************************************************
    Sub OnCreateAllStimuli()
        Dim sz As String

        Dim szLeftRef(2), szLeftTarget(2), szRightRef(2), szRightTarget(2) As String ' Reference and target files of the three intervals
        Dim i As Integer

        ' Creates the files for every row in list order. It stops at the first failure with a
        ' message box, or at a cancel with a status line.
        With FWintern.ItemList
            frmMain.SetProgressbar(0)
            ' Go through all items and create the stimulus files
            For i = 0 To .ItemCount - 1
                ' Create stimuli and report error
                .ItemIndex = i
                ' ItemIndex is set to i before the call. The four arrays are overwritten on each
                ' pass and serve only as scratch space.
                sz = CreateStimFiles(i, szLeftRef, szRightRef, szLeftTarget, szRightTarget)
                If sz <> "" Then
                    sz = "Stimuli could not be created!" & vbCrLf & vbCrLf & sz
                    GoTo SHOW_ERR
                Else
                    System.Windows.Forms.Application.DoEvents() ' Exit for cancellation
                    If gblnCancel = True Then
                        sz = "Creating canceled"
                        GoTo PROC_CANCEL
                    Else
                        ' Percentage of rows done. For example, after 972 of 1944 rows the bar
                        ' shows 50.
                        frmMain.SetProgressbar(CSng(i + 1) / .ItemCount * 100)
                    End If
                End If
            Next i
            ' Reached only when every row succeeds. The error and cancel exits leave ItemIndex at
            ' the row where they stopped.
            .ItemIndex = 0
        End With

        frmMain.SetStatus("All stimuli created.")

PROC_EXIT:
        Exit Sub

        ' Error
SHOW_ERR:
        MsgBox(sz, MsgBoxStyle.Critical, "Create All Stimuli")
        GoTo PROC_EXIT
        ' Cancelled
PROC_CANCEL:
        frmMain.SetStatus("Creating of stimuli canceled!")
        GoTo PROC_EXIT
    End Sub

    Sub OnStimulateAll()
        Dim i, lTO As Integer              ' Index for loop control
        Dim sz, szLeft, szRight As String

        szLeft = ""
        szRight = ""

        ' Runs OnStimulateSelected for each row in order, passing szLeft and szRight as empty
        ' strings.
        With FWintern.ItemList
            ' Set process bar
            frmMain.SetProgressbar(0)
            For i = 0 To .ItemCount - 1
                .ItemIndex = i
                ' lTO receives the timeout of each item. Any non-empty return stops the whole run
                ' at that item.
                sz = OnStimulateSelected(i, lTO, szLeft, szRight)
                If Len(sz) > 0 Then GoTo SHOW_ERR
                System.Windows.Forms.Application.DoEvents() ' Exit for cancellation
                If gblnCancel = True Then
                    frmMain.SetStatus("Stimulation of all items canceled")
                    GoTo PROC_EXIT
                Else
                    ' Same progress rule as OnCreateAllStimuli: rows done divided by ItemCount,
                    ' times 100.
                    frmMain.SetProgressbar(CSng(i + 1) / .ItemCount * 100)
                End If
            Next i
        End With

        frmMain.SetStatus("All items stimulated.")
PROC_EXIT:
        Exit Sub

SHOW_ERR:
        ' Shows the error text returned for the failing row. Rows after it are not played.
        MsgBox(sz, MsgBoxStyle.Critical, "Stimulate All")
        GoTo PROC_EXIT
    End Sub

End Module
