' The link to the audio output device: OSC messages over UDP to the device's host and port.
' The device answers a stimulation with "/Ready" or "/Error"; other messages go to
' Events.OnOutputResponse.
Module Output
    Private mUdp As Net.Sockets.UdpClient
    Private mEP As Net.IPEndPoint
    Private WithEvents tmrPoll As New Timer With {.Interval = 50}
    Private mszReady As String

    Function Connect() As String
        Try
            ' Only an IPv4 address of the host is used; when there is none, Array.Find gives
            ' Nothing, the IPEndPoint constructor throws, and the message names host and port.
            mEP = New Net.IPEndPoint(Array.Find(Net.Dns.GetHostAddresses(gszOutputHost), Function(ip) ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork), glOutputPort)
            ' Port 0 lets the system choose a free local port; the device's answers arrive on it
            ' and are read by Poll.
            mUdp = New Net.Sockets.UdpClient(0)
        Catch ex As Exception
            Return "Output device " & gszOutputHost & ":" & glOutputPort & ": " & ex.Message
        End Try
        ' An empty command starts or checks the MATLAB link; on failure its text is returned
        ' before gblnOutputStable is set and before polling starts.
        Dim szErr As String = Matlab("")
        If Len(szErr) Then Return szErr
        gblnOutputStable = True
        tmrPoll.Start()
        Events.OnConnect()
        Return ""
    End Function

    Sub Disconnect()
        tmrPoll.Stop()
        If mUdp IsNot Nothing Then mUdp.Close()
        mUdp = Nothing
        gblnOutputStable = False
        ' Clearing both channel flags makes SetOutputStatus show the channels offline when
        ' RunCommand redraws the lights.
        gblnConnectLeft = False
        gblnConnectRight = False
        Events.OnDisconnect()
    End Sub

    Sub Send(ByVal szAddress As String, ByVal ParamArray varArgs() As Object)
        ' Sending before Connect, or after Disconnect, does nothing and reports no error.
        If mUdp Is Nothing Then Exit Sub
        Dim b() As Byte = OSC.Encode(szAddress, varArgs)
        mUdp.Send(b, b.Length, mEP)
    End Sub

    ' Loads the files of STIM.WorkDir for the left and the right output
    Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lPar1 As Integer, ByVal lPar2 As Integer) As String
        If mUdp Is Nothing Then Return "Output not connected!"
        ' Both full paths go out as OSC strings; any answer from the device is read later by Poll.
        Send("/Load", STIM.WorkDir & "\" & szLeft & ".wav", STIM.WorkDir & "\" & szRight & ".wav")
        Return ""
    End Function

    Function StartStimulation() As String
        ' Nothing means no answer yet; reset before /Play so an answer caught by the timer's Poll
        ' before WaitForReady runs is still seen there.
        mszReady = Nothing
        ' Each light shows transmitting, or offline when its channel's connect flag is False.
        frmMain.SetOutputStatus(0, 1)
        frmMain.SetOutputStatus(1, 1)
        Send("/Play")
        Return ""
    End Function

    ' Waits up to lTimeOut ms for the end of the stimulation; returns "" or the error text
    Function WaitForReady(ByVal lTimeOut As Integer, ByVal lPar As Integer) As String
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            ' Polls directly instead of waiting for the 50 ms timer, so an answer is seen soon
            ' after it arrives; DoEvents keeps the windows responsive.
            Poll()
            If mszReady IsNot Nothing Then Return mszReady
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop While sw.ElapsedMilliseconds < lTimeOut
        Return "The output device did not answer within " & lTimeOut & " ms."
    End Function

    ' Duration in ms of a stimulus file of STIM.WorkDir, 0 when there is none
    Function GetStimulusDuration(ByVal szName As String) As Integer
        Dim szFile As String = STIM.WorkDir & "\" & szName & ".wav"
        Dim szChunk As String, lSize, lByteRate As Integer
        If Not IO.File.Exists(szFile) Then Return 0
        Using br As New IO.BinaryReader(IO.File.OpenRead(szFile))
            ' Skips the 12-byte RIFF header, then walks the chunks, each a 4-byte id and a
            ' little-endian 4-byte size as BinaryReader reads it.
            br.ReadBytes(12)
            Do
                szChunk = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                lSize = br.ReadInt32()
                ' Duration is data bytes × 1000 / byte rate, in Long so large sizes don't
                ' overflow: 176400 bytes at 176400 bytes/s give 1000 ms. lByteRate is set only
                ' once a "fmt " chunk was read before the data chunk.
                If szChunk = "data" Then Return CLng(lSize) * 1000 \ lByteRate
                If szChunk = "fmt " Then
                    ' The byte rate follows the format tag, channel count and sample rate (8
                    ' bytes); the 12 bytes read are taken off lSize so the skip below lands on the
                    ' next chunk.
                    br.ReadBytes(8)
                    lByteRate = br.ReadInt32()
                    lSize -= 12
                End If
                ' Chunks are padded to an even length, so an odd size skips one byte more: 17
                ' becomes 18.
                br.ReadBytes(lSize + (lSize And 1))
            Loop
        End Using
    End Function

    Private Sub Poll()
        Dim szCmd As String = "", varArgs() As Object = Nothing, ep As Net.IPEndPoint = Nothing
        ' Reads every datagram waiting now, not just one; Available > 0 keeps Receive from
        ' blocking.
        Do While mUdp IsNot Nothing AndAlso mUdp.Available > 0
            ' Datagrams that do not decode as messages are dropped.
            If OSC.Decode(mUdp.Receive(ep), szCmd, varArgs) Then
                Select Case szCmd
                    Case "/Ready" : mszReady = ""
                    ' The first argument becomes the error text; when one batch holds both /Error
                    ' and /Ready, the later of them decides mszReady.
                    Case "/Error" : mszReady = varArgs(0)
                    Case Else : Events.OnOutputResponse(szCmd, varArgs)
                End Select
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Polls every 50 ms while the connection is up, so messages outside WaitForReady still reach
    ''' Events.OnOutputResponse.
    ''' </summary>
    Private Sub tmrPoll_Tick() Handles tmrPoll.Tick
        Poll()
    End Sub
End Module
