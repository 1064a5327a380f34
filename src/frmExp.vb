' The subject's window: request text, interval lights, response buttons and a Continue button.
' Responses: a button or key gives its code, Continue 256, the break key 257, Esc or closing 258.
Public Class frmExp
    Inherits Form

    Enum EXPFLAGS
        EXP_NONE = 0
    End Enum

    ''' <summary>
    ''' Both arrays start empty so the loops over them do nothing before Init builds them.
    ''' </summary>
    Friend btnResponse() As Button = {}
    Friend btnContinue As New Button With {.Text = "Continue", .Size = New Size(150, 50), .Visible = False}
    Private lblLight() As Label = {}
    Private lblRequest As New Label With {.Dock = DockStyle.Top, .Height = 80, .TextAlign = ContentAlignment.MiddleCenter}
    Private lblMessage As New Label With {.Size = New Size(400, 50), .TextAlign = ContentAlignment.MiddleCenter}
    Private pnlLights As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 100}
    Private pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 80}
    Private pnlNext As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 80}
    Private pbProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
    Private lblProgress As New Label With {.Dock = DockStyle.Bottom}
    ''' <summary>
    ''' -1 means no response pending; clicks, keys and closing write a code here, and GetResponse
    ''' takes it and resets it.
    ''' </summary>
    Private mlResponse As Integer = -1
    Private mblnEnabled As Boolean
    ''' <summary>
    ''' An entry's position in mlKeys picks the button whose Tag gives the code.
    ''' </summary>
    Private mlKeys() As Integer = {}, mlContinueKey, mlBreakKey As Integer

    Sub New()
        Font = New Font(Font.FontFamily, 16)
        ' The lambda sets the Continue code directly.
        AddHandler btnContinue.Click, Sub() mlResponse = 256
        pnlNext.Controls.AddRange({lblMessage, btnContinue})
        ' Docking takes controls from the end of the collection first, so from the top they show
        ' request text, lights, buttons and the Continue row, with the progress label above the
        ' bar.
        Controls.AddRange({pnlNext, pnlButtons, pnlLights, lblRequest, lblProgress, pbProgress})
        Text = "Experiment"
        ' KeyPreview lets OnKeyDown see keys even while a button has focus.
        KeyPreview = True
    End Sub

    ' Builds lAFC response buttons and lIFC interval lights
    Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        ' Each call builds new controls: Init(0, 3, 2) gives three buttons "1" to "3" with Tags 0
        ' to 2 and two lights; an lAFC of 0 gives empty arrays.
        ReDim btnResponse(lAFC - 1), lblLight(lIFC - 1)
        For i As Integer = 0 To lAFC - 1
            btnResponse(i) = New Button With {.Size = New Size(150, 60), .Text = (i + 1).ToString(), .Tag = i}
            ' The handler reads the button's Tag at click time, so codes set later by
            ' SetResponseButtons take effect.
            AddHandler btnResponse(i).Click, Sub(sender, e) mlResponse = sender.Tag
        Next
        For i As Integer = 0 To lIFC - 1
            lblLight(i) = New Label With {.Size = New Size(150, 80), .BackColor = Color.DimGray}
        Next
        pnlButtons.Controls.Clear()
        pnlButtons.Controls.AddRange(btnResponse)
        pnlLights.Controls.Clear()
        pnlLights.Controls.AddRange(lblLight)
        ' A response left over from before Init is dropped.
        mlResponse = -1
        Return ""
    End Function

    Sub SetResponseNames(ByVal szNames() As String, ByVal varPar1 As Object, ByVal varPar2 As Object, ByVal varPar3 As Object)
        For i As Integer = 0 To btnResponse.Length - 1
            ' szNames needs at least one entry per button; extra names are ignored.
            btnResponse(i).Text = szNames(i)
        Next
    End Sub

    ' lResp(i) is the code that button i gives
    Sub SetResponseButtons(ByVal lResp() As Integer, ByVal lPar1 As Integer, ByVal lPar2 As Integer)
        For i As Integer = 0 To btnResponse.Length - 1
            ' With lResp {2, 0, 1} the first button reports 2, both when clicked and through its
            ' key.
            btnResponse(i).Tag = lResp(i)
        Next
    End Sub

    ' lKeys(i) gives the code of button i
    Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lContinueKey As Integer, ByVal lBreakKey As Integer)
        mlKeys = lKeys
        mlContinueKey = lContinueKey
        mlBreakKey = lBreakKey
    End Sub

    Sub SetRequestText(ByVal sz As String, ByVal color As Color)
        lblRequest.Text = sz
        lblRequest.ForeColor = color
    End Sub

    Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        ' SetBounds takes left, top, width and height, so this method's arguments are reordered.
        SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        ' Index 256 is the all-dark case of ShowStimScreen, which also hides the message and the
        ' Continue button.
        ShowStimScreen(256, 0)
        Show()
    End Sub

    Sub ShowStartScreen()
        ShowNextScreen("", Color.Black)
    End Sub

    Sub ShowNextScreen(ByVal sz As String, ByVal color As Color)
        lblMessage.Text = sz
        lblMessage.ForeColor = color
        ' The message and Continue stay shown until ShowStimScreen hides them.
        btnContinue.Visible = True
    End Sub

    ' Lights interval lIndex; 256: all dark
    Sub ShowStimScreen(ByVal lIndex As Integer, ByVal lPar As Integer)
        lblMessage.Text = ""
        btnContinue.Visible = False
        For i As Integer = 0 To lblLight.Length - 1
            ' Only the light at lIndex turns yellow; every other light goes back to gray, clearing
            ' highlights set earlier.
            lblLight(i).BackColor = If(i = lIndex, Color.Yellow, Color.DimGray)
        Next
    End Sub

    Sub ShowHighlightedItem(ByVal lIndex As Integer, ByVal color As Color)
        ' Colours one light without resetting the others.
        lblLight(lIndex).BackColor = color
    End Sub

    Sub SetProgress(ByVal lValue As Integer, ByVal sz As String)
        ' lValue must lie within the bar's Minimum and Maximum, 0 to 100 unless changed, or the
        ' assignment throws.
        pbProgress.Value = lValue
        lblProgress.Text = sz
    End Sub

    ' blnPar False: all buttons
    Sub EnableResponse(ByVal blnPar As Boolean)
        ' Enables Continue and every response button together and lets keys give responses.
        SetResponse(True)
    End Sub

    Sub DisableResponse()
        SetResponse(False)
    End Sub

    Private Sub SetResponse(ByVal blnEnabled As Boolean)
        ' mblnEnabled gates the keys in OnKeyDown, so keys give responses exactly while the
        ' buttons are enabled.
        mblnEnabled = blnEnabled
        btnContinue.Enabled = blnEnabled
        For Each btn As Button In btnResponse
            btn.Enabled = blnEnabled
        Next
    End Sub

    ' Hands over a pending response once, else leaves lResp
    Sub GetResponse(ByRef lResp As Integer)
        ' While no code is pending lResp keeps the caller's value, so the caller can poll with its
        ' own sentinel.
        If mlResponse = -1 Then Exit Sub
        lResp = mlResponse
        mlResponse = -1
    End Sub

    ' Keys come through KeyPreview, as the experiment waits in DoEvents loops
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' The key's position picks the button and its Tag the code, so remapped buttons remap
        ' their keys too: lKeys {Keys.A, Keys.B} makes B report the second button's Tag.
        Dim i As Integer = Array.IndexOf(mlKeys, CInt(e.KeyCode))
        ' Escape counts even while responses are disabled and gives the same code as closing the
        ' window.
        If e.KeyCode = Keys.Escape Then
            mlResponse = 258
        ElseIf mblnEnabled Then
            ' A key listed in mlKeys wins over the Continue and break keys when it equals one of
            ' them.
            If i >= 0 Then
                mlResponse = btnResponse(i).Tag
            ElseIf e.KeyCode = mlContinueKey Then
                mlResponse = 256
            ElseIf e.KeyCode = mlBreakKey Then
                mlResponse = 257
            End If
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Closing by the user only hides the form and reports 258, so the same instance can be
        ' shown again; closing for other reasons, such as the application exiting, proceeds.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            mlResponse = 258
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
