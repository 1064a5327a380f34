' A window with a table of results
Public Class frmResult
    Inherits Form

    Public ResultList As clsItemList
    Private grdResult As New DataGridView With {.Dock = DockStyle.Fill}

    Sub New()
        Controls.Add(grdResult)
    End Sub

    ' An empty result list
    Sub Init()
        If ResultList Is Nothing Then ResultList = New clsItemList(grdResult) Else ResultList.Reset()
    End Sub
End Class
