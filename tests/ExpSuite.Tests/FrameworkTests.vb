''' <summary>
''' These xUnit tests each start from a fresh program state, because xUnit builds a new class
''' instance per test and the constructor calls StartProgram. They check the main grid's columns and
''' default variable values, and a save-and-load round trip of the settings file. They also cover
''' validation and applying in the settings form, the combination of variables into items, and
''' NextItem's status changes. One test checks OSC encoding. Where the code under test opens a modal
''' message box, a timer closes it so the test can continue.
''' </summary>
Public Class FrameworkTests
    Sub New()
        StartProgram()
    End Sub

    <Fact>
    Sub StartGivesColumnsAndDefaults()
        Dim szCols As New List(Of String)
        For Each col As DataGridViewColumn In ExpSuite.My.MyProject.Forms.frmMain.grdItemList.Columns
            szCols.Add(col.HeaderText)
        Next
        Assert.Equal("Status Index Sound Amp Azimuth Elevation Channel HRTF Set dTOA Order Response File 0 File 1 File 2 TOA Actual Amp Description", Join(szCols.ToArray()))
        Assert.Equal({"80", "0.5"}, {gconstExp(0).varValue, gconstExp(1).varValue})
        Assert.Equal("0;30;330;45;315;90;270;55;125", Join(gvarExp(1).varValue, ";"))
        Assert.Equal("0;1;2", Join(gvarExp(6).varValue, ";"))
    End Sub

    <Fact>
    Sub SettingsFileRoundTrip()
        Dim szFile As String = gszTestDir & "/settings.ini"
        gconstExp(0).varValue = "70"
        gvarExp(1).varValue = {"10", "20"}
        gvarExp(6).varValue = {}
        DataDirectory.Path(0) = "/sounds"
        Assert.Equal("", SaveSettings(szFile))
        ' An unknown key is appended to show that LoadSettings still returns no error.
        IO.File.AppendAllText(szFile, "Unknown=1" & vbLf)
        ' The framework is restarted so the values asserted below must come from the file.
        FWintern.Start("")
        Assert.Equal("", LoadSettings(szFile))
        Assert.Equal(szFile, gszSettingFileName)
        Assert.Equal("70", gconstExp(0).varValue)
        Assert.Equal({"10", "20"}, gvarExp(1).varValue)
        ' An empty list survives the round trip and comes back with an upper bound of -1.
        Assert.Equal(-1, GetUbound(gvarExp(6).varValue))
        Assert.Equal("/sounds", DataDirectory.Path(0))
    End Sub

    <Fact>
    Sub SettingsFormAppliesValidValuesAndRefusesWrongOnes()
        With ExpSuite.My.MyProject.Forms.frmSettings
            .Show()
            .grdConst.Rows(0).Cells(1).Value = "150"
            .grdVar.Rows(5).Cells(1).Value = "1;2.5;x"
            Dim szErr As String = .CheckValues()
            Assert.Contains("Amplitude: 150 is above the maximum of 100.", szErr)
            Assert.Contains("dTOA: 2.5 is not an integer.", szErr)
            Assert.Contains("dTOA: ""x"" is not a number.", szErr)
            .grdConst.Rows(0).Cells(1).Value = "70"
            ' An empty cell passes validation and is applied as an empty list.
            .grdVar.Rows(5).Cells(1).Value = ""
            Assert.Equal("", .CheckValues())
            .btnOK.PerformClick()
            .Hide()
        End With
        Assert.Equal("70", gconstExp(0).varValue)
        Assert.Equal(-1, GetUbound(gvarExp(5).varValue))
    End Sub

    <Fact>
    Sub CreateItemListGivesAllCombinations()
        FWintern.Start("")
        Assert.Equal(0, Events.OnCreateItemList())
        With ItemList
            Assert.Equal(1944, .ItemCount)
            Assert.Equal({"1", "gaussiannoise300ms.wav", "0", "0", "0", "hrtf_M_hrtf 256 exp.mat", "-4", "0", "80"},
                         {.Item(0, "INDEX"), .Item(0, "SOUND"), .Item(0, "AZIMUTH"), .Item(0, "ELEVATION"), .Item(0, "CHANNEL"), .Item(0, "HRTF SET"), .Item(0, "dTOA"), .Item(0, "ORDER"), .Item(0, "AMP")})
            Assert.Equal({"1", "30", "1"}, {.Item(1, "Order"), .Item(3, "Azimuth"), .Item(27, "channel")})
        End With

        ' Elevation is paired with azimuth by position: a shorter list is refused in a message box
        Dim szCaption As String = ""
        ' The timer ticks on the UI thread while the message box runs its modal loop. It closes
        ' the last opened modal form and keeps its caption, so OnCreateItemList can return 1.
        Dim tmrDismiss As New Timer With {.Interval = 50}
        AddHandler tmrDismiss.Tick, Sub()
                                        Dim frm As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                        If frm.Modal Then szCaption = frm.Text : frm.Close()
                                    End Sub
        tmrDismiss.Start()
        ' One elevation against the longer default azimuth list.
        gvarExp(2).varValue = {"0"}
        Assert.Equal(1, Events.OnCreateItemList())
        tmrDismiss.Stop()
        Assert.Equal("Create Item List", szCaption)
    End Sub

    <Fact>
    Sub NextItemFinishesTheCurrentItem()
        CreateItems("tone.wav", "0;30", "0;0", "0")
        With ItemList
            .ItemIndex = 0
            .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing
            ' NextItem marks the current item FinishedOK and returns False while items remain,
            ' True after the last one.
            Assert.False(.NextItem(-1))
            Assert.Equal(1, .ItemIndex)
            Assert.Equal(clsItemList.Status.FinishedOK, .ItemStatus(0))
            Assert.Equal(clsItemList.Status.Idle, .ItemStatus(1))
            Assert.True(.NextItem(-1))
            Assert.Equal(clsItemList.Status.FinishedOK, .ItemStatus(1))
        End With
    End Sub

    <Fact>
    Sub OscMessagesEncodeAndDecode()
        Dim szCmd As String = "", varArgs() As Object = Nothing, szFirst As String = ""
        Assert.True(OSC.Decode(OSC.Encode("/MIDI/In", 3, 79.5, "a.wav"), szCmd, varArgs))
        Assert.Equal("/MIDI/In", szCmd)
        ' 79.5 comes back as a Single because OSC float arguments are 32-bit.
        Assert.Equal(New Object() {3, 79.5F, "a.wav"}, varArgs)
        OSC.SeparateCommand(szCmd, szFirst)
        ' SeparateCommand takes off the first path element without its slash and leaves the rest
        ' in szCmd.
        Assert.Equal({"MIDI", "/In"}, {szFirst, szCmd})
    End Sub
End Class
