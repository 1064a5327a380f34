' Named data directories of the experiment, set in the settings
Module DataDirectory
    Public gszDirName As New List(Of String)
    Private mszPath As New List(Of String)

    Sub AddDir(ByVal szName As String, ByVal szPath As String)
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
