Module STIM
    ' Folder of the stimulus files
    Public WorkDir As String = IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar)
End Module
