' Stand-in for the audio output device, which is not here: it plays nothing. It listens for OSC
' messages over UDP on the port given on its command line and prints each one. "/Load" takes the
' left and right files; "/Play" waits for the longer file's duration and answers "/Ready", or
' "/Error" when a file is missing.
Module OutputDevice
    Sub Main(ByVal szArgs() As String)
        Dim udp As New Net.Sockets.UdpClient(CInt(szArgs(0)))
        Dim ep As Net.IPEndPoint = Nothing, szCmd As String = "", varArgs() As Object = Nothing
        Dim szFiles() As Object = {}, b() As Byte
        Console.WriteLine("Output device stand-in listening on port " & szArgs(0))
        Do
            If OSC.Decode(udp.Receive(ep), szCmd, varArgs) Then
                Console.WriteLine(szCmd & " " & String.Join(" ", varArgs))
                If szCmd = "/Load" Then szFiles = varArgs
                If szCmd = "/Play" Then
                    Dim szMissing As Object = Array.Find(szFiles, Function(sz) Not IO.File.Exists(sz))
                    If szMissing Is Nothing Then
                        Threading.Thread.Sleep(szFiles.Max(Function(sz) Duration(sz)))
                        b = OSC.Encode("/Ready")
                    Else
                        b = OSC.Encode("/Error", "File not found: " & szMissing)
                    End If
                    udp.Send(b, b.Length, ep)
                End If
            End If
        Loop
    End Sub

    ' Duration in ms of a WAV file with the usual 44-byte header
    Private Function Duration(ByVal szFile As String) As Integer
        Dim b() As Byte = IO.File.ReadAllBytes(szFile)
        Return CLng(b.Length - 44) * 1000 \ BitConverter.ToInt32(b, 28)
    End Function
End Module
