' Open Sound Control messages: an address, a type tag string and the arguments (int32, float32,
' string), each padded to four bytes, numbers in big-endian order
Module OSC
    ''' <summary>
    ''' Builds the message in one pass, collecting type tags beside the argument bytes, then joins
    ''' address, tags and arguments: Encode("/Play") gives "/Play" padded to 8 bytes plus "," padded
    ''' to 4, 12 bytes in all.
    ''' </summary>
    Function Encode(ByVal szAddress As String, ByVal ParamArray varArgs() As Object) As Byte()
        Dim szTags As String = ","
        Dim bArgs As New List(Of Byte)
        For Each varArg As Object In varArgs
            If TypeOf varArg Is String Then
                szTags &= "s"
                bArgs.AddRange(Pad(varArg))
            ElseIf TypeOf varArg Is Integer Then
                szTags &= "i"
                bArgs.AddRange(BigEndian(BitConverter.GetBytes(CInt(varArg))))
            Else
                szTags &= "f"
                bArgs.AddRange(BigEndian(BitConverter.GetBytes(CSng(varArg))))
            End If
        Next
        Dim b As New List(Of Byte)(Pad(szAddress))
        b.AddRange(Pad(szTags))
        b.AddRange(bArgs)
        Return b.ToArray()
    End Function

    ' False when b is not a message
    Function Decode(ByVal b() As Byte, ByRef szCmd As String, ByRef varArgs() As Object) As Boolean
        ' l is the read position; each Read call moves it past what it read, strings to the next
        ' four-byte boundary.
        Dim l As Integer = 0
        szCmd = ReadString(b, l)
        Dim szTags As String = ReadString(b, l)
        If Left(szCmd, 1) <> "/" Or Left(szTags, 1) <> "," Then Return False
        ' The tag string ",if" gives two arguments at indexes 0 and 1; a bare "," gives an empty
        ' array.
        ReDim varArgs(szTags.Length - 2)
        For i As Integer = 1 To szTags.Length - 1
            Select Case szTags(i)
                Case "i"c : varArgs(i - 1) = BitConverter.ToInt32(ReadNumber(b, l), 0)
                Case "f"c : varArgs(i - 1) = BitConverter.ToSingle(ReadNumber(b, l), 0)
                Case "s"c : varArgs(i - 1) = ReadString(b, l)
                Case Else : Return False
            End Select
        Next
        Return True
    End Function

    ' Takes the first part of an address: "/MIDI/In" gives "MIDI" and leaves "/In"
    Sub SeparateCommand(ByRef szCmd As String, ByRef szFirst As String)
        ' The search starts at the second character, skipping the leading "/"; with no further "/"
        ' the whole rest is taken: "/Play" gives "Play" and leaves "".
        Dim l As Integer = InStr(2, szCmd, "/")
        If l = 0 Then l = Len(szCmd) + 1
        szFirst = Mid(szCmd, 2, l - 2)
        szCmd = Mid(szCmd, l)
    End Sub

    Private Function Pad(ByVal sz As String) As Byte()
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(sz)
        ' One to four zero bytes are always added, so the string ends with a zero even when its
        ' length is a multiple of four: 5 bytes become 8, 4 bytes become 8, 0 bytes become 4.
        ReDim Preserve b((b.Length \ 4 + 1) * 4 - 1)
        Return b
    End Function

    Private Function BigEndian(ByVal b() As Byte) As Byte()
        ' Reversal swaps machine order and big-endian order both ways, so the same call serves
        ' Encode and ReadNumber.
        If BitConverter.IsLittleEndian Then Array.Reverse(b)
        Return b
    End Function

    Private Function ReadString(ByVal b() As Byte, ByRef l As Integer) As String
        Dim lEnd As Integer = Array.IndexOf(b, CByte(0), l)
        ReadString = Text.Encoding.UTF8.GetString(b, l, lEnd - l)
        ' Skips the terminator and padding: a terminator at offset 5 moves l to 8, the layout Pad
        ' writes.
        l = (lEnd \ 4 + 1) * 4
    End Function

    Private Function ReadNumber(ByVal b() As Byte, ByRef l As Integer) As Byte()
        Dim bNumber(3) As Byte
        Array.Copy(b, l, bNumber, 0, 4)
        l += 4
        Return BigEndian(bNumber)
    End Function
End Module
