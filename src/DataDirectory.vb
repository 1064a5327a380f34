' Named data directories of the experiment, set in the settings
Module DataDirectory
    Public gszDirName As New List(Of String)
    Private mszPath As New List(Of String)

    ' Adds a directory, or sets the path of the one of that name
    Sub AddDir(ByVal szName As String, ByVal szPath As String)
        If gszDirName.Contains(szName) Then
            Path(gszDirName.IndexOf(szName)) = szPath
            Exit Sub
        End If
        gszDirName.Add(szName)
        mszPath.Add(szPath)
    End Sub

    Property Path(ByVal lIndex As Integer) As String
        Get
            Return mszPath(lIndex)
        End Get
        Set(ByVal value As String)
            mszPath(lIndex) = value
        End Set
    End Property
End Module
