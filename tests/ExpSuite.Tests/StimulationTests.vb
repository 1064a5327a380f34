Public Class StimulationTests
    Implements IClassFixture(Of OutputDeviceFixture)

    Sub New(ByVal device As OutputDeviceFixture)
        StartProgram()
        Assert.Equal("", Output.Connect())
    End Sub

    <Fact>
    Sub CreateStimFilesWritesFilesAndColumns()
        Dim sStimL(2), sStimR(2), sSndL(2), sSndR(2) As String
        ' The second sound entry names the subfolder sub, which holds no sound files; item 1 uses
        ' it and gets the error checked below.
        CreateItems("tone.wav;sub\", "30", "0", "1")
        Assert.Equal("", Create.CreateStimFiles(0, sStimL, sSndL, sStimR, sSndR))
        Assert.Equal({"tone.wav", "tone.wav", "2"}, {ItemList.Item(0, "FILE 0"), ItemList.Item(0, "FILE 2"), ItemList.Item(0, "TOA")})
        Assert.Equal("Stim_tone_AZI30_ELE0_set_CH0_TCH0", sStimL(0))
        For Each sz As String In {sStimL(0), sSndL(2), sStimR(1)}
            Assert.True(CheckStimulationFile(sz), sz)
        Next
        Assert.StartsWith("No sound files available in subfolder:", Create.CreateStimFiles(1, sStimL, sSndL, sStimR, sSndR))
        IO.File.Delete(gszTestDir & "/snd/tone.wav")
        IO.File.Delete(gszTestDir & "/stim/" & sStimL(0) & ".wav")
        Assert.StartsWith("Error using HRTF_TOA_CreateStimFile", Create.CreateStimFiles(0, sStimL, sSndL, sStimR, sSndR))
    End Sub

    <Fact>
    Sub StimulateSelectedPlaysThreeRovedIntervals()
        CreateItems("tone.wav", "0", "0", "2")
        Assert.Equal("", Events.OnStimulateSelected(0, 0, "", ""))
        ' The amplitudes of the intervals are joined by "/", and each must lie within 0.5 of 80.
        Dim szAmp() As String = Split(ItemList.Item(0, "ACTUAL AMP"), "/")
        Assert.Equal(3, szAmp.Length)
        For Each sz As String In szAmp
            Assert.InRange(Val(sz), 79.5, 80.5)
        Next
    End Sub

    <Fact>
    Sub StimulateAllStopsWhenCancelled()
        CreateItems("tone.wav", "0;30", "0;0", "0")
        Events.OnStimulateAll()
        Assert.NotEqual("", ItemList.Item(1, "ACTUAL AMP"))
        CreateItems("tone.wav", "0;30", "0;0", "0")
        ' With cancel set before the run, only item 0 gets a stimulus file and item 1 stays empty.
        gblnCancel = True
        Events.OnStimulateAll()
        Assert.Equal({"tone.wav", ""}, {ItemList.Item(0, "FILE 0"), ItemList.Item(1, "FILE 0")})
    End Sub

    <Fact>
    Sub ConnectionAndTimeoutWithoutDevice()
        Assert.True(gblnOutputStable And gblnConnectLeft And gblnConnectRight)
        Output.Disconnect()
        Assert.False(gblnOutputStable Or gblnConnectLeft Or gblnConnectRight)
        ' No process listens on 9124. Connect and LoadStimulationFile still return no error, but
        ' WaitForReady gives up after 100 ms.
        glOutputPort = 9124
        Assert.Equal("", Output.Connect())
        Assert.Equal("", Output.LoadStimulationFile("a", "b", 0, 0))
        Output.StartStimulation()
        Assert.Equal("The output device did not answer within 100 ms.", Output.WaitForReady(100, 0))
        Output.Disconnect()
        Assert.Equal("Output not connected!", Output.LoadStimulationFile("a", "b", 0, 0))
    End Sub

    <Fact>
    Sub ExperimentRecordsResponses()
        Dim mnuExperiment As ToolStripMenuItem = ExpSuite.My.MyProject.Forms.frmMain.MainMenuStrip.Items(1)
        Dim tmrSubject As New Timer With {.Interval = 50}
        Dim frmExp As frmExp = ExpSuite.My.MyProject.Forms.frmExp
        CreateItems("tone.wav", "0", "0", "1;2")
        ' The subject: Continue when shown, else the second button
        AddHandler tmrSubject.Tick, Sub()
                                        ' The simulated subject presses Continue when it is shown,
                                        ' otherwise response button 1, so every recorded response
                                        ' is "1".
                                        If frmExp.btnContinue.Visible And frmExp.btnContinue.Enabled Then frmExp.btnContinue.PerformClick() Else frmExp.btnResponse(1).PerformClick()
                                    End Sub
        tmrSubject.Start()
        ItemList.ItemIndex = 0
        ' PerformClick returns only after the run, so the timer must be started before it.
        mnuExperiment.DropDownItems(5).PerformClick()
        tmrSubject.Stop()
        Assert.Equal(1, ItemList.ItemIndex)
        Assert.Equal({"1", "1"}, {ItemList.Item(0, "RESPONSE"), ItemList.Item(1, "RESPONSE")})
        Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(1))
    End Sub

    <Fact>
    Sub ResultsMergeAnsweredItems()
        CreateItems("tone.wav", "0;30", "0;0", "0;1")
        For i As Integer = 0 To 3
            ' All four items share a TOA of 2, and only item 3 is answered "1".
            ItemList.Item(i, "TOA") = "2"
            ItemList.Item(i, "RESPONSE") = "0"
            ItemList.ItemStatus(i) = clsItemList.Status.FinishedOK
        Next
        ItemList.Item(3, "RESPONSE") = "1"
        ' The four items merge into one row per azimuth, 0 and 30, each with TOA 2 in column 7.
        Result.Execute(0)
        Dim frmResult As frmResult = Application.OpenForms(Application.OpenForms.Count - 1)
        With frmResult.ResultList
            Assert.Equal({"2", "0", "2", "50", "30", "2", "100"}, {.ItemCount & "", .Item(0, 3), .Item(0, 7), .Item(0, 8), .Item(1, 3), .Item(1, 7), .Item(1, 8)})
        End With
        frmResult.Close()

        Dim swOut As New IO.StringWriter
        Console.SetOut(swOut)
        Result.Execute(1)
        Assert.Matches("^HRTF_TOA_PlotResults\(\[2\],\[50\],\{'0'\},'HRTF-TOA Results -- .*\(0/0\)'\)\s+HRTF_TOA_PlotResults\(\[2\],\[100\],.*\(30/0\)'\)\s*$", swOut.ToString())

        ' An item without TOA is a group of its own, not one with the previous item's TOA
        ItemList.Item(3, "TOA") = ""
        Result.Execute(0)
        frmResult = Application.OpenForms(Application.OpenForms.Count - 1)
        ' Clearing item 3's TOA splits it into a third row.
        Assert.Equal(3, frmResult.ResultList.ItemCount)
        frmResult.Close()
    End Sub
End Class
