' The main window: menus, the item list and the status strip
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Start hands this grid to clsItemList, which sets it up and fills it in virtual mode.
    ''' </summary>
    Friend grdItemList As New DataGridView With {.Dock = DockStyle.Fill}
    Private mnuResults As New ToolStripMenuItem("&Results")
    Private lblStatus As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private pbStatus As New ToolStripProgressBar
    ''' <summary>
    ''' Index 0 is the left and 1 the right output channel, as SetOutputStatus reads them.
    ''' </summary>
    Private lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel, New ToolStripStatusLabel}
    Private lblConnection As New ToolStripStatusLabel

    Sub New()
        Dim mnuMain As New MenuStrip, stsMain As New StatusStrip
        ' The item only raises gblnCancel; waiting code such as WaitHP reads the flag and stops.
        Dim mnuCancel As New ToolStripMenuItem("&Cancel", Nothing, Sub() gblnCancel = True)
        mnuCancel.ShortcutKeyDisplayString = "Esc"
        mnuMain.Items.Add(New ToolStripMenuItem("&File", Nothing,
            New ToolStripMenuItem("&Open settings...", Nothing, AddressOf OpenSettings),
            New ToolStripMenuItem("&Save settings as...", Nothing, AddressOf SaveSettingsAs),
            New ToolStripMenuItem("E&xit", Nothing, Sub() Close())))
        mnuMain.Items.Add(New ToolStripMenuItem("&Experiment", Nothing,
            New ToolStripMenuItem("&Settings...", Nothing, Sub() frmSettings.ShowDialog(Me)),
            New ToolStripMenuItem("Create &item list", Nothing, Sub() RunCommand(Sub() ExpSuite.Events.OnCreateItemList())),
            New ToolStripMenuItem("Create all s&timuli", Nothing, Sub() RunCommand(Sub() ExpSuite.Events.OnCreateAllStimuli())),
            New ToolStripMenuItem("Stimulate s&elected", Nothing, AddressOf StimulateSelected),
            New ToolStripMenuItem("Stimulate &all", Nothing, Sub() RunCommand(Sub() ExpSuite.Events.OnStimulateAll())),
            New ToolStripMenuItem("Start e&xperiment", Nothing, AddressOf StartExperiment),
            mnuCancel))
        mnuMain.Items.Add(New ToolStripMenuItem("&Output", Nothing,
            New ToolStripMenuItem("&Connect", Nothing, Sub() RunCommand(AddressOf Output.Connect)),
            New ToolStripMenuItem("&Disconnect", Nothing, Sub() RunCommand(Sub() Output.Disconnect()))))
        mnuMain.Items.Add(mnuResults)
        stsMain.Items.AddRange({lblStatus, pbStatus, lblOutput(0), lblOutput(1), lblConnection})
        ' Docking takes the strips first, so the grid fills the space left between menu and status
        ' strip.
        Controls.AddRange({grdItemList, mnuMain, stsMain})
        MainMenuStrip = mnuMain
        ' KeyPreview lets Esc reach OnKeyDown even while the grid has focus.
        KeyPreview = True
        Text = "HRTF-TOA"
        Icon = My.Resources.Icon
        Size = New Size(1000, 600)
        ' Draws the connection and output lights for the state at start.
        SetConnection()
    End Sub

    ' Each command starts uncancelled and shows the error text it returns
    Private Sub RunCommand(ByVal fnCommand As Func(Of String))
        ' Cleared before each command so a cancel left from an earlier one doesn't stop it.
        gblnCancel = False
        Dim szErr As String = fnCommand()
        ' Len of "" is 0, so only a non-empty text shows a message box.
        If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical)
        ' After every command, failed ones too, the connection and output lights are redrawn from
        ' the global flags.
        SetConnection()
    End Sub

    Private Sub RunCommand(ByVal subCommand As Action)
        ' Wraps the Action as a Func that returns "", so both overloads share the cancel reset,
        ' error display and redraw.
        RunCommand(Function()
                       subCommand()
                       Return ""
                   End Function)
    End Sub

    Private Sub OpenSettings()
        Dim dlg As New OpenFileDialog With {.Filter = "Settings (*.ini)|*.ini|All files|*.*"}
        ' Nothing is loaded when the dialog is cancelled.
        If dlg.ShowDialog(Me) = DialogResult.OK Then RunCommand(Function() LoadSettings(dlg.FileName))
    End Sub

    Private Sub SaveSettingsAs()
        ' Offers the file last saved or loaded.
        Dim dlg As New SaveFileDialog With {.Filter = "Settings (*.ini)|*.ini", .FileName = gszSettingFileName}
        If dlg.ShowDialog(Me) = DialogResult.OK Then RunCommand(Function() SaveSettings(dlg.FileName))
    End Sub

    Private Sub StimulateSelected()
        Dim lTO As Integer, szLeft As String = "", szRight As String = ""
        ' In parentheses ItemIndex is passed as a value, so the handler cannot set the property
        ' through it; lTO, szLeft and szRight take whatever the handler writes and are dropped
        ' afterwards.
        RunCommand(Function() ExpSuite.Events.OnStimulateSelected((ItemList.ItemIndex), lTO, szLeft, szRight))
    End Sub

    Private Sub StartExperiment()
        Dim rectPos As RECT
        ' The experiment window is given the primary screen's working area, the screen without the
        ' taskbar.
        With Screen.PrimaryScreen.WorkingArea
            rectPos.Left = .Left : rectPos.Top = .Top : rectPos.Width = .Width : rectPos.Height = .Height
        End With
        RunCommand(Function()
                       ExpSuite.Events.OnExpShow(glExpType, rectPos)
                       Dim szErr As String = ExpSuite.Events.OnStartExperiment((ItemList.ItemIndex))
                       ' Hidden after the run whatever its result, before RunCommand shows any
                       ' error.
                       frmExp.Hide()
                       Return szErr
                   End Function)
    End Sub

    ' The Results menu: entry i runs Result.Execute(i)
    Sub SetResultList(ByVal szList As String)
        ' Split gives one entry for "", so an empty list still makes one menu entry with an empty
        ' name; "A;B" gives entries running Execute(0) and Execute(1).
        Dim szNames() As String = Split(szList, ";")
        mnuResults.DropDownItems.Clear()
        For i As Integer = 0 To szNames.Length - 1
            ' Copying i into a variable declared inside the loop gives each entry's lambda its own
            ' index.
            Dim lIndex As Integer = i
            mnuResults.DropDownItems.Add(szNames(i), Nothing, Sub() RunCommand(Sub() Result.Execute(lIndex)))
        Next
    End Sub

    Sub SetStatus(ByVal sz As String)
        lblStatus.Text = sz
    End Sub

    Sub SetProgressbar(ByVal dPercent As Double)
        ' The Double is rounded to a whole number on assignment and must lie within the bar's
        ' range, 0 to 100 by default.
        pbStatus.Value = dPercent
    End Sub

    ' Output light of a channel: offline when not connected, else transmitting (1) or idle (0)
    Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        ' A channel whose connect flag is False shows offline whatever lStatus is; channel 0 reads
        ' gblnConnectLeft and channel 1 gblnConnectRight.
        If Not If(lChannel = 0, gblnConnectLeft, gblnConnectRight) Then
            lblOutput(lChannel).Image = My.Resources.network_offline
        ElseIf lStatus = 1 Then
            lblOutput(lChannel).Image = My.Resources.network_transmit_receive
        Else
            lblOutput(lChannel).Image = My.Resources.network_idle
        End If
    End Sub

    Private Sub SetConnection()
        ' Both output lights are reset to idle, or offline for a channel not connected.
        lblConnection.Image = If(gblnOutputStable, My.Resources.connected, My.Resources.disconnected)
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' Esc sets the same flag as the Cancel item; a running command's DoEvents loop lets this
        ' handler run and then sees the flag.
        If e.KeyCode = Keys.Escape Then gblnCancel = True
        MyBase.OnKeyDown(e)
    End Sub
End Class
