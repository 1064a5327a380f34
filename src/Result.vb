' Turns the finished responses in the global ItemList into per-condition scores, shown either in a
' table form or as MATLAB plots. Execute picks the output. Both paths first call CheckRepetition,
' which merges items sharing sound, channel, azimuth, elevation, TOA and dTOA into one Item
' holding the answer count and correct count. They then trim the array to the merged count and
' sort it: SortArray (channel, azimuth, TOA) for the table, and SortArrayFigures (azimuth,
' elevation, channel) for the plots. Percent correct is always dCorrect / lNr * 100, rounded to
' two decimals.
Imports System.Math

Friend Module Result

    ''' <summary>
    ''' One entry per unique combination of sound, channel, direction, TOA and dTOA. dCorrect holds the
    ''' number of correct answers, not a percentage. lNr holds how many answers were merged.
    ''' </summary>
    Private Structure Item
        Dim lTOA As Integer
        Dim ldTOA As Integer
        Dim szSound As String
        Dim lCh As Integer
        Dim dCorrect As Double

        Dim szAzi As String
        Dim szEle As String
        Dim lNr As Integer
    End Structure

    ''' <summary>
    ''' Index 0 opens the table, 1 plots every item and 2 plots only the selected items; any other
    ''' index does nothing. The empty-list check here also protects ShowResultsTable, which sizes
    ''' its array from ItemCount without checking.
    ''' </summary>
    Sub Execute(ByRef lIndex As Integer)

        If ItemList.ItemCount <= 0 Then
            MsgBox("No Items available in current item list!", MsgBoxStyle.Exclamation, "Results")
            Exit Sub
        End If
        Select Case lIndex
            Case 0
                ShowResultsTable()
            Case 1
                PlotResults()
            Case 2
                PlotResults(True)
            Case Else

        End Select
    End Sub

    Sub PlotResults(Optional ByVal bSelectedOnly As Boolean = False)

        Dim ItemArr() As Item
        Dim lNr As Integer
        Dim lIndex As Integer
        Dim szError As String

        ' Plotting goes through the Matlab call, so it is refused unless gblnOutputStable is set.
        If Not gblnOutputStable Then
            MsgBox("MATLAB connection required!", MsgBoxStyle.Critical, "Plot Results")
            Exit Sub
        End If
        ' The array is sized to the number of candidate items, an upper bound on merged entries
        ' because each entry consumes at least one item; CheckRepetition fills it from index 0 and
        ' returns the filled count in lNr.
        If bSelectedOnly Then
            ReDim ItemArr(ItemList.SelectedItems.Length - 1)
        Else
            ReDim ItemArr(ItemList.ItemCount - 1)
        End If

        Call CheckRepetition(ItemArr, lNr, bSelectedOnly)
        If lNr = 0 Then Exit Sub
        ' Trimming drops the unfilled tail so the sort and the grouping loop see only real
        ' entries.
        ReDim Preserve ItemArr(lNr - 1)
        ' The sort makes entries with equal azimuth strings adjacent, and within them equal
        ' elevations, which the grouping loop below depends on.
        Call SortArrayFigures(ItemArr)

        Dim szFileN As String = gszSettingFileName
        ' Long setting paths keep the text up to the first backslash, then "...\", then a tail
        ' starting after a backslash. Example: with i = 3 (as in "C:\"), l steps back through
        ' backslashes until at least 47 characters follow it.
        If Len(szFileN) > 50 Then
            Dim i As Integer = InStr(1, szFileN, "\")
            Dim szFile As String
            szFile = Left(szFileN, i) & "...\"
            Dim l As Integer = InStrRev(szFileN, "\")
            ' The loop stops at the latest when l reaches the first backslash, because the path is
            ' longer than 50 characters.
            Do While szFileN.Length - l < 50 - i
                l = InStrRev(szFileN, "\", l - 1)
            Loop
            Dim szEnd As String = Right(szFileN, szFileN.Length - l)
            szFileN = szFile & szEnd
        End If
        ' A quote in the path is doubled, as MATLAB strings need.
        szFileN = Replace(szFileN, "'", "''")

        ' Each outer pass collects one run of entries with the same azimuth and elevation and
        ' sends them as one plot.
        lIndex = 0
        Do While lIndex < ItemArr.Length
            Dim szChannels As String = "{'" & ItemArr(lIndex).lCh.ToString
            Dim szTOA As String = "[" & ItemArr(lIndex).ldTOA.ToString
            ' Example: 3 correct out of 4 answers gives 75.
            Dim szPercent As String = "[" & TStr(Round(ItemArr(lIndex).dCorrect / ItemArr(lIndex).lNr * 100, 2))

            lIndex += 1
            ' Without this guard the last entry would read past the array in the While condition.
            If lIndex < ItemArr.Length Then
                Do While ItemArr(lIndex).szAzi = ItemArr(lIndex - 1).szAzi And ItemArr(lIndex).szEle = ItemArr(lIndex - 1).szEle
                    szChannels &= "','" & ItemArr(lIndex).lCh.ToString
                    szTOA &= "," & ItemArr(lIndex).ldTOA.ToString
                    szPercent &= "," & TStr(Round(ItemArr(lIndex).dCorrect / ItemArr(lIndex).lNr * 100, 2))
                    lIndex += 1
                    ' Needed because VB's And evaluates both comparisons, so the While test would
                    ' index one past the end after the last entry.
                    If lIndex = ItemArr.Length Then Exit Do
                Loop
            End If

            szChannels &= "'}"
            szTOA &= "]"
            szPercent &= "]"

            ' The plot gets a dTOA, percentage and channel for each entry in the run; sound and
            ' TOA are not passed. lIndex - 1 is the run's last entry, whose azimuth and elevation
            ' label the figure.
            szError = Matlab("HRTF_TOA_PlotResults(" & szTOA & "," & _
                                          szPercent & "," & _
                                          szChannels & ",'HRTF-TOA Results -- " & Date.Now.ToString("dd.MM.yyyy, HH:mm") & "h ','dTOA','Pc','ch','" & _
                                          szFileN & " (" & ItemArr(lIndex - 1).szAzi & "/" & ItemArr(lIndex - 1).szEle & ")')")

            ' The first non-empty error string ends the loop, so the remaining groups are not
            ' plotted.
            If szError <> "" Then MsgBox("Error when plotting results:" & vbNewLine & szError, MsgBoxStyle.Critical, "Plot Results") : Exit Do
        Loop
    End Sub

    Sub ShowResultsTable()
        Dim ItemArr() As Item
        Dim resFrm As New frmResult
        Dim lNr As Integer
        Dim lIndex As Integer
        resFrm.Init()
        ReDim ItemArr(ItemList.ItemCount - 1)
        Call CheckRepetition(ItemArr, lNr)

        If lNr = 0 Then Exit Sub
        ReDim Preserve ItemArr(lNr - 1)
        ' The table is ordered by channel, then numeric azimuth, then TOA.
        Call SortArray(ItemArr)

        'Create Table
        resFrm.Init()
        resFrm.Text = "Results Table"
        With resFrm.ResultList
            .AddCol("Index", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Sound", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Channel", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Azimuth", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Elevation", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("TOA", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("dTOA", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Items", clsItemList.ItemListFlags.ifString, , , )
            .AddCol("Correct [%]", clsItemList.ItemListFlags.ifString, , , )
            ' One row per merged entry; column 0 is a 1-based running number, not the item list
            ' index.
            .ItemCount = UBound(ItemArr) + 1
            For lIndex = 0 To UBound(ItemArr)
                .Item(lIndex, 0) = TStr(lIndex + 1)
                .Item(lIndex, 1) = ItemArr(lIndex).szSound
                .Item(lIndex, 2) = TStr(ItemArr(lIndex).lCh)
                .Item(lIndex, 3) = ItemArr(lIndex).szAzi
                .Item(lIndex, 4) = ItemArr(lIndex).szEle
                .Item(lIndex, 5) = ItemArr(lIndex).lTOA.ToString
                .Item(lIndex, 6) = ItemArr(lIndex).ldTOA.ToString
                .Item(lIndex, 7) = ItemArr(lIndex).lNr.ToString
                ' lNr is at least 1 for every stored entry, since CheckRepetition starts each new
                ' entry at 1.
                .Item(lIndex, 8) = TStr(Round(ItemArr(lIndex).dCorrect / ItemArr(lIndex).lNr * 100, 2))
            Next
            resFrm.Show()
            resFrm.Width = 900
            .SetOptimalColWidth()
        End With
    End Sub

    ''' <summary>
    ''' Fills ItemArr from index 0 with merged entries and leaves their count in lNr. Only items
    ''' with a non-empty RESPONSE and status FinishedOK are counted; any other item adds neither an
    ''' entry nor an answer.
    ''' </summary>
    Private Sub CheckRepetition(ByRef ItemArr() As Item, ByRef lNr As Integer, Optional ByVal bSelectedOnly As Boolean = False)
        Dim ItemIndexes() As Integer
        Dim NextItem As Item
        Dim lCompIndex As Integer
        Dim lIndex As Integer
        Dim i As Integer
        With ItemList
            ' On an empty list lNr is not touched, and callers rely on their own fresh zero.
            If .ItemCount = 0 Then Exit Sub
            lNr = 0
            If bSelectedOnly Then
                ' SelectedItems is used directly as the index list, so the caller's array size
                ' must match its length.
                ItemIndexes = .SelectedItems
            Else
                ReDim ItemIndexes(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    ItemIndexes(i) = i
                Next
            End If
            For i = 0 To ItemIndexes.Length - 1
                If Len(.Item(ItemIndexes(i), "RESPONSE")) > 0 And .ItemStatus(ItemIndexes(i)) = clsItemList.Status.FinishedOK Then
                    NextItem = New Item ' an empty TOA or dTOA gives 0
                    NextItem.szSound = .Item(ItemIndexes(i), "SOUND")
                    ' Val gives 0 for text without a leading number, so such channels merge with
                    ' channel 0.
                    NextItem.lCh = Val(.Item(ItemIndexes(i), "CHANNEL"))
                    NextItem.szAzi = .Item(ItemIndexes(i), "AZIMUTH")
                    NextItem.szEle = .Item(ItemIndexes(i), "ELEVATION")
                    If Len(.Item(ItemIndexes(i), "TOA")) > 0 Then
                        NextItem.lTOA = .Item(ItemIndexes(i), "TOA")
                    End If
                    If Len(.Item(ItemIndexes(i), "DTOA")) > 0 Then
                        NextItem.ldTOA = Val(.Item(ItemIndexes(i), "DTOA"))
                    End If
                    ' In VB a True comparison converts to -1, so multiplying by -1 gives 1 for a
                    ' correct response (RESPONSE equals ORDER) and 0 otherwise. dCorrect therefore
                    ' counts correct answers.
                    NextItem.dCorrect = -1 * CDbl(Val(.Item(ItemIndexes(i), "RESPONSE")) = Val(.Item(ItemIndexes(i), "ORDER")))
                    'Check if entry already exists:
                    lCompIndex = 0
                    ' A linear scan over the array looks for an entry with all six key fields
                    ' equal. Exit For leaves lIndex on the matching entry, which the merge branch
                    ' below updates.
                    If lNr > 0 Then
                        For lIndex = 0 To UBound(ItemArr)
                            With ItemArr(lIndex)
                                If .szSound = NextItem.szSound And .lCh = NextItem.lCh And .szAzi = NextItem.szAzi And .szEle = NextItem.szEle _
                                    And .lTOA = NextItem.lTOA And .ldTOA = NextItem.ldTOA Then lCompIndex = 1
                            End With
                            If lCompIndex <> 0 Then Exit For
                        Next
                    End If
                    ' A new combination is appended at lNr with one answer. It stays inside the
                    ' array because lNr never exceeds the number of items processed.
                    If lCompIndex = 0 Then
                        With ItemArr(lNr)
                            .szSound = NextItem.szSound
                            .lCh = NextItem.lCh
                            .szAzi = NextItem.szAzi
                            .szEle = NextItem.szEle
                            .lTOA = NextItem.lTOA
                            .ldTOA = NextItem.ldTOA
                            .lNr = 1
                            .dCorrect = NextItem.dCorrect
                            lNr += 1
                        End With
                    Else
                        ' A repeated combination adds its 0 or 1 to dCorrect and one answer to
                        ' lNr, so duplicates are pooled rather than listed.
                        With ItemArr(lIndex)
                            .dCorrect += NextItem.dCorrect
                            .lNr += 1
                        End With
                    End If
                End If
            Next i
            ' The message appears only when the list has items but none qualifies; callers then
            ' see lNr = 0 and stop.
            If lNr = 0 Then MsgBox("There are no valid items in the current item list!", MsgBoxStyle.Critical)
        End With
    End Sub

    ''' <summary>
    ''' Exchange sort in place: every pair i &lt; j is compared and swapped when out of order. The
    ''' resulting order is channel ascending, then numeric azimuth, then TOA. Entries equal on all
    ''' three keys keep no guaranteed order.
    ''' </summary>
    Private Sub SortArray(ByRef ItemArr() As Item)
        Dim lIndex As Integer
        Dim lIndex1 As Integer
        ' A one-element array serves as the temporary holder for swapping two structures.
        Dim TempItem(0) As Item
        For lIndex = 0 To UBound(ItemArr) - 1
            For lIndex1 = lIndex + 1 To UBound(ItemArr)
                If ItemArr(lIndex).lCh = ItemArr(lIndex1).lCh Then
                    If Val(ItemArr(lIndex).szAzi) = Val(ItemArr(lIndex1).szAzi) Then
                        If ItemArr(lIndex).lTOA > ItemArr(lIndex1).lTOA Then
                            TempItem(0) = ItemArr(lIndex)
                            ItemArr(lIndex) = ItemArr(lIndex1)
                            ItemArr(lIndex1) = TempItem(0)
                        End If
                    Else
                        If Val(ItemArr(lIndex).szAzi) > Val(ItemArr(lIndex1).szAzi) Then
                            TempItem(0) = ItemArr(lIndex)
                            ItemArr(lIndex) = ItemArr(lIndex1)
                            ItemArr(lIndex1) = TempItem(0)
                        End If
                    End If
                Else
                    If ItemArr(lIndex).lCh > ItemArr(lIndex1).lCh Then
                        TempItem(0) = ItemArr(lIndex)
                        ItemArr(lIndex) = ItemArr(lIndex1)
                        ItemArr(lIndex1) = TempItem(0)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same exchange sort with a different key order: azimuth as a string, then numeric elevation,
    ''' then channel. This puts equal azimuth/elevation pairs next to each other for PlotResults.
    ''' </summary>
    Private Sub SortArrayFigures(ByRef ItemArr() As Item)
        Dim lIndex As Integer
        Dim lIndex1 As Integer
        Dim TempItem(0) As Item
        For lIndex = 0 To UBound(ItemArr) - 1
            For lIndex1 = lIndex + 1 To UBound(ItemArr)
                If ItemArr(lIndex).szAzi = ItemArr(lIndex1).szAzi Then
                    If Val(ItemArr(lIndex).szEle) = Val(ItemArr(lIndex1).szEle) Then
                        If ItemArr(lIndex).lCh > ItemArr(lIndex1).lCh Then
                            TempItem(0) = ItemArr(lIndex)
                            ItemArr(lIndex) = ItemArr(lIndex1)
                            ItemArr(lIndex1) = TempItem(0)
                        End If
                    Else
                        If Val(ItemArr(lIndex).szEle) > Val(ItemArr(lIndex1).szEle) Then
                            TempItem(0) = ItemArr(lIndex)
                            ItemArr(lIndex) = ItemArr(lIndex1)
                            ItemArr(lIndex1) = TempItem(0)
                        End If
                    End If
                Else
                    ' Azimuths are compared as text here, so "10" sorts before "9"; equal strings
                    ' still end up adjacent, which is what the grouping needs.
                    If ItemArr(lIndex).szAzi > ItemArr(lIndex1).szAzi Then
                        TempItem(0) = ItemArr(lIndex)
                        ItemArr(lIndex) = ItemArr(lIndex1)
                        ItemArr(lIndex1) = TempItem(0)
                    End If
                End If
            Next
        Next
    End Sub

End Module
