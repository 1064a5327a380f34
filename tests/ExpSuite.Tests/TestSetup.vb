' The program's start sequence with small settings: a 200 ms sound in a temporary sound folder,
' no breaks, and an output device stand-in on port 9123 for the tests that need one.
Module TestSetup
    ''' <summary>
    ''' This folder is deleted and rebuilt by every StartProgram, which also restores files that a
    ''' test deleted.
    ''' </summary>
    Public gszTestDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hrtf-toa-tests")

    Sub StartProgram()
        ' Start runs first, and the paths and values set after it take effect.
        FWintern.Start("")
        If IO.Directory.Exists(gszTestDir) Then IO.Directory.Delete(gszTestDir, True)
        IO.Directory.CreateDirectory(gszTestDir & "/snd/sub")
        IO.Directory.CreateDirectory(gszTestDir & "/stim")
        DataDirectory.Path(0) = gszTestDir & "/snd"
        DataDirectory.Path(1) = gszTestDir
        STIM.WorkDir = gszTestDir & "/stim"
        WriteWav(gszTestDir & "/snd/tone.wav", 200)
        ' Zero breaks keep the stimulation tests quick.
        glPreStimBreak = 0 : glInterStimBreak = 0 : glPreStimVisu = 0 : glPostStimVisu = 0
        glOutputPort = 9123
        gblnCancel = False
    End Sub

    ' Sets the variables to these lists and creates the item list
    Sub CreateItems(ByVal szSound As String, ByVal szAzimuth As String, ByVal szElevation As String, ByVal szOrder As String)
        ' Indexes 0 to 6 are sound, azimuth, elevation, channel, HRTF set, dTOA and order,
        ' matching the item columns.
        gvarExp(0).varValue = SplitList(szSound)
        gvarExp(1).varValue = SplitList(szAzimuth)
        gvarExp(2).varValue = SplitList(szElevation)
        gvarExp(3).varValue = SplitList("0")
        gvarExp(4).varValue = SplitList("set.mat")
        gvarExp(5).varValue = SplitList("2")
        gvarExp(6).varValue = SplitList(szOrder)
        Assert.Equal(0, Events.OnCreateItemList())
    End Sub

    ' A silent 16-bit mono WAV file at 8 kHz
    Sub WriteWav(ByVal szFile As String, ByVal lMs As Integer)
        Using bw As New IO.BinaryWriter(IO.File.Create(szFile))
            bw.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : bw.Write(36 + lMs * 16)
            bw.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : bw.Write(16) : bw.Write(CShort(1)) : bw.Write(CShort(1))
            bw.Write(8000) : bw.Write(16000) : bw.Write(CShort(2)) : bw.Write(CShort(16))
            bw.Write(Text.Encoding.ASCII.GetBytes("data")) : bw.Write(lMs * 16) : bw.Write(New Byte(lMs * 16 - 1) {})
        End Using
    End Sub
End Module

Public Class OutputDeviceFixture
    Implements IDisposable
    Private mDevice As Process

    Sub New()
        Dim szExe As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(OutputDeviceFixture).Assembly.Location), "OutputDevice.exe")
        ' OutputDevice.exe is expected next to the test assembly and is run under mono with port
        ' 9123.
        mDevice = Process.Start(New ProcessStartInfo("mono", """" & szExe & """ 9123") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim evListening As New Threading.ManualResetEvent(False)
        AddHandler mDevice.OutputDataReceived, Sub() evListening.Set()
        mDevice.BeginOutputReadLine()
        evListening.WaitOne(20000)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        mDevice.Kill()
    End Sub
End Class
