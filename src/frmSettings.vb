' The settings window: experiment constants and variables, and the framework's settings
Public Class frmSettings
    Inherits Form

    ''' <summary>
    ''' grdConst row i belongs to gconstExp(i) and grdVar row i to gvarExp(i). grdFW holds the mszFW
    ''' rows first, then one row per data directory. CheckValues and OK_Click read cells by these
    ''' row positions, which is why users cannot add rows.
    ''' </summary>
    Friend grdConst As New DataGridView, grdVar As New DataGridView, grdFW As New DataGridView
    Friend btnOK As New Button With {.Text = "OK"}
    Private cmbExpType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private chkExpOnTop As New CheckBox With {.Text = "Experiment window on top", .AutoSize = True}
    ''' <summary>
    ''' Each callback is set by its Set...Callback method and invoked with ?., so an unset one is
    ''' skipped: mOnSet after OK applies values, mOnLoad after filling, mOnChange on a cell edit,
    ''' mOnExpType on a type change.
    ''' </summary>
    Private mOnSet, mOnLoad, mOnChange, mOnExpType As Action
    ''' <summary>
    ''' True while VisibleChanged refills the grids and combo box, so those programmatic changes do
    ''' not fire mOnChange or mOnExpType.
    ''' </summary>
    Private mblnFilling As Boolean
    ' Rows of grdFW before the data directories
    Private ReadOnly mszFW() As String = {"Pre-stimulus break", "Inter-stimulus break", "Pre-stimulus visual cue",
        "Post-stimulus visual cue", "Output device host", "Output device port", "Work directory"}

    Sub New()
        Dim tabMain As New TabControl With {.Dock = DockStyle.Fill}
        Dim pnlBottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 35, .FlowDirection = FlowDirection.RightToLeft}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim szTabs() As String = {"Constants", "Variables", "Framework"}, grd() As DataGridView = {grdConst, grdVar, grdFW}
        For i As Integer = 0 To 2
            With grd(i)
                .Dock = DockStyle.Fill
                .AllowUserToAddRows = False
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                .Columns.Add("Name", "Name")
                .Columns.Add("Value", "Value")
                .Columns.Add("Unit", "Unit")
                ' Only the Value column can be edited; CellText reads only column 1.
                .Columns(0).ReadOnly = True
                .Columns(2).ReadOnly = True
            End With
            AddHandler grd(i).CellValueChanged, Sub() If Not mblnFilling Then mOnChange?.Invoke()
            tabMain.TabPages.Add(szTabs(i))
            tabMain.TabPages(i).Controls.Add(grd(i))
        Next
        AddHandler cmbExpType.SelectedIndexChanged, Sub() If Not mblnFilling Then mOnExpType?.Invoke()
        AddHandler btnOK.Click, AddressOf OK_Click
        ' The panel flows right to left, so Cancel, added first, sits at the far right.
        pnlBottom.Controls.AddRange({btnCancel, btnOK, chkExpOnTop, cmbExpType})
        Controls.AddRange({tabMain, pnlBottom})
        CancelButton = btnCancel
        Text = "Settings"
        Size = New Size(800, 450)
    End Sub

    Sub SetOnSetCallback(ByVal fn As Action)
        mOnSet = fn
    End Sub

    Sub SetOnLoadCallback(ByVal fn As Action)
        mOnLoad = fn
    End Sub

    Sub SetOnChangeCallback(ByVal fn As Action)
        mOnChange = fn
    End Sub

    Sub SetOnExpTypeCallback(ByVal fn As Action)
        mOnExpType = fn
    End Sub

    Private Sub AddRow(ByVal grd As DataGridView, ByVal szName As String, ByVal varValue As Object, ByVal szUnit As String, ByVal szDescription As String)
        ' Rows.Add returns the new row's index, which is used to put the description on the name
        ' cell as a tooltip.
        grd.Rows(grd.Rows.Add(szName, varValue, szUnit)).Cells(0).ToolTipText = szDescription
    End Sub

    Private Function CellText(ByVal grd As DataGridView, ByVal lRow As Integer) As String
        ' Appending "" turns a Nothing cell value into an empty string.
        Return grd.Rows(lRow).Cells(1).Value & ""
    End Function

    Sub UpdateConstants()
        grdConst.Rows.Clear()
        For i As Integer = 0 To GetUbound(gconstExp)
            AddRow(grdConst, gconstExp(i).szName, gconstExp(i).varValue, gconstExp(i).szUnit, gconstExp(i).szDescription)
        Next
    End Sub

    ' Fills the form each time it is shown
    Private Sub frmSettings_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        Dim i As Integer
        ' The order must match mszFW, because row i of grdFW takes mszFW(i) as its name and
        ' varFW(i) as its value.
        Dim varFW() As Object = {glPreStimBreak, glInterStimBreak, glPreStimVisu, glPostStimVisu, gszOutputHost, glOutputPort, STIM.WorkDir}
        ' Set on hide as well as on show; the refill below runs only on show.
        gblnSettingsForm = Visible
        If Not Visible Then Exit Sub
        mblnFilling = True
        UpdateConstants()
        grdVar.Rows.Clear()
        For i = 0 To GetUbound(gvarExp)
            ' A variable's list is shown joined by ";", and SplitList splits it again in
            ' CheckValues and OK_Click.
            AddRow(grdVar, gvarExp(i).szName, Join(gvarExp(i).varValue, ";"), gvarExp(i).szUnit, gvarExp(i).szDescription)
        Next
        grdFW.Rows.Clear()
        For i = 0 To mszFW.Length - 1
            ' Only the first four rows, the breaks and cues, take the unit ms.
            AddRow(grdFW, mszFW(i), varFW(i), If(i < 4, "ms", ""), "")
        Next
        For i = 0 To gszDirName.Count - 1
            ' These rows start at index mszFW.Length, which is where OK_Click reads them back.
            AddRow(grdFW, gszDirName(i), DataDirectory.Path(i), "", "Data directory")
        Next
        cmbExpType.Items.Clear()
        cmbExpType.Items.AddRange(gszExpTypeNames)
        cmbExpType.SelectedIndex = glExpType
        chkExpOnTop.Checked = gblnExpOnTop
        mblnFilling = False
        mOnLoad?.Invoke()
    End Sub

    ' Error text for each value that breaks its flags, "" when all are valid
    Function CheckValues() As String
        Dim i As Integer
        CheckValues = ""
        ' All messages are concatenated, each ending in vbCrLf, so one message box lists every bad
        ' value.
        For i = 0 To GetUbound(gconstExp)
            CheckValues &= CheckValue(gconstExp(i).szName, CellText(grdConst, i), gconstExp(i).Flags, gconstExp(i).dMin, gconstExp(i).dMax)
        Next
        For i = 0 To GetUbound(gvarExp)
            ' Each list entry is checked on its own: for "1;2.5;x", 1 passes, 2.5 is not an
            ' integer and x is not a number.
            For Each sz As String In SplitList(CellText(grdVar, i))
                CheckValues &= CheckValue(gvarExp(i).szName, sz, gvarExp(i).Flags, gvarExp(i).dMin, gvarExp(i).dMax)
            Next
        Next
        For i = 0 To 3
            ' Rows 0 to 3 must be integers of at least 0.
            CheckValues &= CheckValue(mszFW(i), CellText(grdFW, i), VariableFlags.vfInteger Or VariableFlags.vfHasMin, 0, 0)
        Next
        ' Row 5, the port, must be an integer from 0 to 65535; rows 4 and 6 are not checked.
        CheckValues &= CheckValue(mszFW(5), CellText(grdFW, 5), VariableFlags.vfInteger Or VariableFlags.vfHasMin Or VariableFlags.vfHasMax, 0, 65535)
    End Function

    Private Function CheckValue(ByVal szName As String, ByVal szValue As String, ByVal lFlags As VariableFlags, ByVal dMin As Double, ByVal dMax As Double) As String
        Dim d As Double
        ' Values without a numeric flag pass, and so do empty cells.
        If (lFlags And (VariableFlags.vfNumeric Or VariableFlags.vfReal Or VariableFlags.vfInteger)) = 0 Or szValue = "" Then Return ""
        ' The invariant culture makes "2.5" parse with a point, whatever the system locale.
        If Not Double.TryParse(szValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
            Return szName & ": """ & szValue & """ is not a number." & vbCrLf
        ElseIf (lFlags And VariableFlags.vfInteger) <> 0 And d <> Int(d) Then
            Return szName & ": " & szValue & " is not an integer." & vbCrLf
        ElseIf (lFlags And VariableFlags.vfHasMin) <> 0 And d < dMin Then
            Return szName & ": " & szValue & " is below the minimum of " & TStr(dMin) & "." & vbCrLf
        ElseIf (lFlags And VariableFlags.vfHasMax) <> 0 And d > dMax Then
            Return szName & ": " & szValue & " is above the maximum of " & TStr(dMax) & "." & vbCrLf
        End If
        Return ""
    End Function

    ' Applies all values when each is valid
    Private Sub OK_Click()
        Dim i As Integer, szErr As String = CheckValues()
        ' Any error text stops the apply, so no global changes while a value is invalid.
        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical, "Settings")
            Exit Sub
        End If
        For i = 0 To GetUbound(gconstExp)
            gconstExp(i).varValue = CellText(grdConst, i)
        Next
        For i = 0 To GetUbound(gvarExp)
            gvarExp(i).varValue = SplitList(CellText(grdVar, i))
        Next
        ' Val reads the leading number of text that CheckValues has already accepted.
        glPreStimBreak = Val(CellText(grdFW, 0))
        glInterStimBreak = Val(CellText(grdFW, 1))
        glPreStimVisu = Val(CellText(grdFW, 2))
        glPostStimVisu = Val(CellText(grdFW, 3))
        gszOutputHost = CellText(grdFW, 4)
        glOutputPort = Val(CellText(grdFW, 5))
        STIM.WorkDir = CellText(grdFW, 6)
        For i = 0 To gszDirName.Count - 1
            DataDirectory.Path(i) = CellText(grdFW, mszFW.Length + i)
        Next
        glExpType = cmbExpType.SelectedIndex
        gblnExpOnTop = chkExpOnTop.Checked
        ' mOnSet runs after every global is updated; setting DialogResult then closes a modal
        ' dialog.
        mOnSet?.Invoke()
        DialogResult = DialogResult.OK
    End Sub
End Class
