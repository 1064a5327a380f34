' Builds the stimulus files for one item-list row and reports the first failure as text. It first
' resolves the row's SOUND entry into the FILE 0 to FILE 2 columns. For each of those three files
' it derives a CH0 and a CH1 stimulus name, and has the MATLAB function HRTF_TOA_CreateStimFile
' write any file that CheckStimulationFile does not report. When the row has a dTOA value, the
' column selected by ORDER also gets a target file on the channel named by CHANNEL, and the TOA
' that MATLAB returns is written back to the row's TOA column. The derived names reach the caller
' through the four ByRef arrays, and frmMain's two output lights stay on for the whole run.
Imports ExpSuite.FWintern

Module Create
    ''' <summary>
    ''' Each of the four arrays must accept indices 0 to 2, since every column writes there. The two
    ''' target arrays are only written when dTOA is set, so otherwise they keep what the caller
    ''' passed. Returns an empty string on success, otherwise the message from MATLAB or from the
    ''' checks below. An exception, such as CInt on a non-numeric ORDER, passes through the Finally
    ''' with no message.
    ''' </summary>
    Public Function CreateStimFiles(ByVal lRow As Integer, ByRef szLeftRef() As String, ByRef szRightRef() As String, ByRef szLeftTarget() As String, ByRef szRightTarget() As String) As String
        Dim i_col As Integer

        CreateStimFiles = ""

        With frmMain
            ' Switches both output lights on and lets the form process pending messages, so the
            ' change is drawn before the MATLAB work blocks the thread.
            Call .SetOutputStatus(0, 1)
            Call .SetOutputStatus(1, 1)
            Call System.Windows.Forms.Application.DoEvents()

            Try
                With ItemList
                    ' Sound need to be set in item list as wav could otherwise not be found because
                    ' duplicates are possible in different subfolders.
                    If Right(.Item(lRow, "SOUND"), 1) = "\" Then
                        ' Read list of files in this subfolder
                        Dim colSound As Collection = New Collection
                        ' Dir with a path ending in a backslash enumerates the files in that
                        ' subfolder. Each later Dir() call returns the next name until an empty
                        ' string ends the loop.
                        Dim szDir As String = Dir(DataDirectory.Path(0) & "\" & .Item(lRow, "SOUND"))
                        Do Until szDir = vbNullString
                            Call colSound.Add(szDir)
                            szDir = Dir()
                        Loop
                        ' An empty subfolder is an error for the row, reported before any FILE
                        ' column is touched.
                        If colSound.Count = 0 Then
                            ' No file found in subfolder
                            CreateStimFiles = "No sound files available in subfolder:" & vbCrLf & .Item(lRow, "SOUND")
                            Exit Function
                        Else
                            Call Randomize()

                            ' All three folders have same setup
                            If .Item(lRow, "FILE 0") = "" Then
                                ' Int(Count * Rnd() + 1) yields 1 to Count, matching the
                                ' Collection's 1-based index: with 5 files and Rnd() = 0.73 it is
                                ' Int(4.65) = 4, the fourth name. The pick only happens while FILE
                                ' 0 is empty, so a file chosen on an earlier call stays with the
                                ' row. The stored value is the subfolder plus the file name,
                                ' relative to DataDirectory.Path(0).
                                .Item(lRow, "FILE 0") = .Item(lRow, "SOUND") & colSound.Item(CInt(Int((colSound.Count * Rnd()) + 1))).ToString()
                            End If
                            ' All three columns hold the same file, so the three names built per
                            ' side in the loop come out identical.
                            .Item(lRow, "FILE 1") = .Item(lRow, "FILE 0")
                            .Item(lRow, "FILE 2") = .Item(lRow, "FILE 0")
                        End If
                    ElseIf LCase(Right(.Item(lRow, "SOUND"), 4)) <> ".wav" Then
                        ' A SOUND without a .wav extension, checked case-insensitively, gets
                        ' ".wav" appended, so "tone" becomes "tone.wav".
                        .Item(lRow, "FILE 0") = .Item(lRow, "SOUND") & ".wav"
                        .Item(lRow, "FILE 1") = .Item(lRow, "SOUND") & ".wav"
                        .Item(lRow, "FILE 2") = .Item(lRow, "SOUND") & ".wav"
                    Else
                        ' Just the same for all
                        .Item(lRow, "FILE 0") = .Item(lRow, "SOUND")
                        .Item(lRow, "FILE 1") = .Item(lRow, "SOUND")
                        .Item(lRow, "FILE 2") = .Item(lRow, "SOUND")
                    End If

                    For i_col = 0 To 2
                        ' Example: FILE "noise\a.wav", AZIMUTH 30, ELEVATION 10, HRTF SET "s1.mat"
                        ' and CHANNEL 1 give "Stim_noise__a_AZI30_ELE10_s1_CH0_TCH1". The
                        ' backslash becomes "__" so files from a subfolder map to one flat name in
                        ' STIM.WorkDir. CH0 matches the channel argument 0 passed to MATLAB for
                        ' this file.
                        szLeftRef(i_col) = "Stim_" & Replace(Replace(.Item(lRow, "FILE " & i_col.ToString()), ".wav", ""), "\", "__") & "_AZI" & .Item(lRow, "AZIMUTH") & "_ELE" & .Item(lRow, "ELEVATION") & "_" & Replace(.Item(lRow, "HRTF SET"), ".mat", "") & "_CH0_TCH" & .Item(lRow, "CHANNEL")
                        ' also used for TOA check
                        If .Item(lRow, "dTOA") <> "" Then szLeftTarget(i_col) = szLeftRef(i_col) & "_TOA" & .Item(lRow, "dTOA")

                        ' Same name with CH1, matching channel argument 1. A target name appends
                        ' "_TOA" and the dTOA text, for example "..._CH1_TCH1_TOA0.5".
                        szRightRef(i_col) = "Stim_" & Replace(Replace(.Item(lRow, "FILE " & i_col.ToString()), ".wav", ""), "\", "__") & "_AZI" & .Item(lRow, "AZIMUTH") & "_ELE" & .Item(lRow, "ELEVATION") & "_" & Replace(.Item(lRow, "HRTF SET"), ".mat", "") & "_CH1_TCH" & .Item(lRow, "CHANNEL")
                        ' also used for TOA check
                        If .Item(lRow, "dTOA") <> "" Then szRightTarget(i_col) = szRightRef(i_col) & "_TOA" & .Item(lRow, "dTOA")

                        ' Create standard stimulation files
                        If CheckStimulationFile(szLeftRef(i_col)) = False Then
                            ' Arguments in order are stimPar (a MATLAB workspace variable), the
                            ' output path in STIM.WorkDir, the source wav under
                            ' DataDirectory.Path(0), azimuth, elevation, channel argument 0,
                            ' CHANNEL, and the HRTF set under DataDirectory.Path(1). Row values
                            ' other than the paths are pasted in unquoted, so they must already be
                            ' valid MATLAB literals.
                            CreateStimFiles = Matlab("HRTF_TOA_CreateStimFile(stimPar,'" & STIM.WorkDir & "\" & szLeftRef(i_col) & "','" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",0," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "');")
                            ' Any non-empty result from Matlab is treated as an error and returned
                            ' at once. Files already created for earlier columns remain.
                            If Len(CreateStimFiles) <> 0 Then Exit Function
                            frmMain.SetStatus("File: " & szLeftRef(i_col) & " (Item " & (lRow + 1).ToString() & ") created")
                        End If

                        If CheckStimulationFile(szRightRef(i_col)) = False Then
                            CreateStimFiles = Matlab("HRTF_TOA_CreateStimFile(stimPar,'" & STIM.WorkDir & "\" & szRightRef(i_col) & "','" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",1," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "');")
                            If Len(CreateStimFiles) <> 0 Then Exit Function
                            frmMain.SetStatus("File: " & szRightRef(i_col) & " (Item " & (lRow + 1).ToString() & ") created")
                        End If

                        ' If TOA define create file with TOA defined
                        If .Item(lRow, "dTOA") <> "" Then
                            ' The target is made only for the column whose index equals ORDER. An
                            ' ORDER outside 0 to 2 matches no column, so no target file or TOA is
                            ' produced.
                            If i_col = CInt(.Item(lRow, "ORDER")) Then
                                ' CHANNEL is compared as text, so only exactly "0" or "1" selects
                                ' a branch.
                                If .Item(lRow, "CHANNEL") = "0" Then
                                    If CheckStimulationFile(szLeftTarget(i_col)) = False Then
                                        CreateStimFiles = Matlab("toa=HRTF_TOA_CreateStimFile(stimPar,'" & STIM.WorkDir & "\" & szLeftTarget(i_col) & "','" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",0," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "','" & .Item(lRow, "dTOA") & "');")
                                        If Len(CreateStimFiles) <> 0 Then Exit Function
                                        frmMain.SetStatus("File: " & szLeftTarget(i_col) & " (Item " & (lRow + 1).ToString() & ") created")

                                        ' The call above assigned its result to the MATLAB
                                        ' variable toa. Its first element is read back and stored
                                        ' as text in the row's TOA column via Proc.TStr.
                                        Dim dData As Double(,) = New Double(0, 0) {}
                                        CreateStimFiles = MatlabGetRealMatrix2("toa", dData)
                                        .Item(lRow, "TOA") = Proc.TStr(dData(0, 0))
                                        frmMain.SetStatus("Real TOA calculated. (Item " & (lRow + 1).ToString() & ", " & .Item(lRow, "HRTF SET") & ", CH0)")
                                    Else
                                        ' get TOA
                                        CreateStimFiles = Matlab("toa=HRTF_TOA_CreateStimFile(stimPar,[],'" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",0," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "','" & .Item(lRow, "dTOA") & "');")
                                        ' Here the target file is already reported, and the call
                                        ' passes [] in place of the output path. toa is still read
                                        ' back, so the TOA column is filled on every run.
                                        If Len(CreateStimFiles) <> 0 Then Exit Function

                                        Dim dData As Double(,) = New Double(0, 0) {}
                                        CreateStimFiles = MatlabGetRealMatrix2("toa", dData)
                                        .Item(lRow, "TOA") = Proc.TStr(dData(0, 0))
                                        frmMain.SetStatus("Real TOA calculated. (Item " & (lRow + 1).ToString() & ", " & .Item(lRow, "HRTF SET") & ", CH0)")
                                    End If
                                ' Mirrors the CHANNEL "0" branch with channel argument 1 and the
                                ' CH1 target name.
                                ElseIf .Item(lRow, "CHANNEL") = "1" Then
                                    If CheckStimulationFile(szRightTarget(i_col)) = False Then
                                        CreateStimFiles = Matlab("toa=HRTF_TOA_CreateStimFile(stimPar,'" & STIM.WorkDir & "\" & szRightTarget(i_col) & "','" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",1," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "','" & .Item(lRow, "dTOA") & "');")
                                        If Len(CreateStimFiles) <> 0 Then Exit Function
                                        frmMain.SetStatus("File: " & szRightTarget(i_col) & " (Item " & (lRow + 1).ToString() & ") created")

                                        Dim dData As Double(,) = New Double(0, 0) {}
                                        CreateStimFiles = MatlabGetRealMatrix2("toa", dData)
                                        .Item(lRow, "TOA") = Proc.TStr(dData(0, 0))
                                        frmMain.SetStatus("Real TOA calculated. (Item " & (lRow + 1).ToString() & ", " & .Item(lRow, "HRTF SET") & ", CH1)")
                                    Else
                                        ' get TOA
                                        CreateStimFiles = Matlab("toa=HRTF_TOA_CreateStimFile(stimPar,[],'" & DataDirectory.Path(0) & "\" & .Item(lRow, "FILE " & i_col.ToString()) & "'," & .Item(lRow, "AZIMUTH") & "," & .Item(lRow, "ELEVATION") & ",1," & .Item(lRow, "CHANNEL") & ",'" & DataDirectory.Path(1) & "\" & .Item(lRow, "HRTF SET") & "','" & .Item(lRow, "dTOA") & "');")
                                        If Len(CreateStimFiles) <> 0 Then Exit Function

                                        Dim dData As Double(,) = New Double(0, 0) {}
                                        CreateStimFiles = MatlabGetRealMatrix2("toa", dData)
                                        .Item(lRow, "TOA") = Proc.TStr(dData(0, 0))
                                        frmMain.SetStatus("Real TOA calculated. (Item " & (lRow + 1).ToString() & ", " & .Item(lRow, "HRTF SET") & ", CH1)")
                                    End If
                                Else
                                    ' Reached only when dTOA is set and the current column equals
                                    ' ORDER. A row with any other CHANNEL but no dTOA still gets
                                    ' its reference files without an error.
                                    CreateStimFiles = "No valid channel defined for item " & (lRow + 1).ToString()
                                    Exit Function
                                End If
                            End If
                        End If
                    Next i_col
                End With
            Finally ' every exit turns the output lights off again
                ' The Finally also runs on the Exit Function paths above, after their error text
                ' has already been set.
                Call .SetOutputStatus(0, 0)
                Call .SetOutputStatus(1, 0)
                Call System.Windows.Forms.Application.DoEvents()
            End Try
        End With

        ' Reached only after all three columns have been processed, so a normal completion returns
        ' an empty string.
        CreateStimFiles = ""
    End Function
End Module
