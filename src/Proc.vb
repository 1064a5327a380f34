Module Proc
    ' Number as text with "." as decimal point
    Function TStr(ByVal d As Double) As String
        Return d.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
