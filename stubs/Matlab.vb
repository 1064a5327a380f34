' Stand-in for MATLAB, which is not here. CreateObject("Matlab.Application") finds this class.
' It knows the two functions of this experiment: HRTF_TOA_CreateStimFile writes the target file
' as a copy of the sound file (no HRTF rendering) and gives the dTOA argument as its result;
' HRTF_TOA_PlotResults prints the call. A result assigned by "name=..." is kept for GetFullMatrix.
<Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class MatlabApplication
    Private mdVars As New Dictionary(Of String, Double)

    ' Returns "" or an error text like MATLAB's
    Public Function Execute(ByVal szCmd As String) As String
        Dim szVar As String = "", szFunc As String, szArgs() As String
        Dim l As Integer = InStr(szCmd, "(")
        If l = 0 Then Return ""
        szFunc = Left(szCmd, l - 1)
        If InStr(szFunc, "=") Then
            szVar = Split(szFunc, "=")(0)
            szFunc = Split(szFunc, "=")(1)
        End If
        Select Case szFunc
            Case "HRTF_TOA_CreateStimFile"
                ' stimPar, target, sound file, azimuth, elevation, ear, channel, HRTF set [, dTOA]
                szArgs = Split(Replace(Mid(szCmd, l + 1, InStrRev(szCmd, ")") - l - 1), "'", ""), ",")
                If Not IO.File.Exists(szArgs(2)) Then Return "Error using HRTF_TOA_CreateStimFile" & vbLf & "Unable to open file """ & szArgs(2) & """."
                If szArgs(1) <> "[]" Then IO.File.Copy(szArgs(2), szArgs(1) & ".wav", True)
                If szVar <> "" Then mdVars(szVar) = Val(szArgs(8))
            Case "HRTF_TOA_PlotResults"
                Console.WriteLine(szCmd)
            Case Else
                Return "Undefined function or variable '" & szFunc & "'."
        End Select
        Return ""
    End Function

    Public Sub GetFullMatrix(ByVal szName As String, ByVal szWorkspace As String, ByRef dReal(,) As Double, ByRef dImag(,) As Double)
        If Not mdVars.ContainsKey(szName) Then Throw New ArgumentException("Undefined function or variable '" & szName & "'.")
        dReal = New Double(0, 0) {{mdVars(szName)}}
    End Sub
End Class
