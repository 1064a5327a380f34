' The item list: rows of text cells under named columns, shown in a DataGridView with each
' item's status in the first grid column.
Public Class clsItemList
    ''' <summary>
    ''' Bit flags combined with Or: ifString Or ifCopyable is 1 + 32 = 33.
    ''' </summary>
    <Flags> Enum ItemListFlags
        ifString = 1
        ifInteger = 2
        ifNumeric = 4
        ifSelection = 8
        ifDescription = 16
        ifCopyable = 32
        ifFilename = 64
        ifDuration = 128
    End Enum

    ''' <summary>
    ''' Idle shows as an empty status cell; the other states show their names.
    ''' </summary>
    Enum Status
        Idle
        Processing
        FinishedOK
    End Enum

    ''' <summary>
    ''' The grid runs in virtual mode and stores no values: it asks CellValueNeeded for each cell it
    ''' draws, so the lists below hold the only copy of the data.
    ''' </summary>
    Private WithEvents grdList As DataGridView
    Private mszCols As New List(Of String)
    Private mszData As New List(Of String())
    ''' <summary>
    ''' mszData and mStatus have one entry per row each; the ItemCount setter rebuilds both
    ''' together.
    ''' </summary>
    Private mStatus As New List(Of Status)

    Sub New(ByVal grd As DataGridView)
        grdList = grd
        With grdList
            .VirtualMode = True
            .ReadOnly = True
            .AllowUserToAddRows = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        End With
        ' Reset needs grdList already set, since it clears the grid's columns.
        Reset()
    End Sub

    ''' <summary>
    ''' Columns must be added through AddCol before ItemCount is set, because each row's array is
    ''' sized from the column count at that moment.
    ''' </summary>
    Sub Reset()
        mszCols.Clear()
        ItemCount = 0
        grdList.Columns.Clear()
        ' Grid column 0 always holds the status, so data column c is grid column c + 1.
        grdList.Columns.Add("Status", "Status")
    End Sub

    Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szMask As String = "", Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0)
        mszCols.Add(szName)
        grdList.Columns.Add(szName, szName)
    End Sub

    ' Setting the count gives that many empty items
    Property ItemCount() As Integer
        Get
            Return mszData.Count
        End Get
        Set(ByVal value As Integer)
            ' RowCount goes to 0 first so the grid asks for no values while the lists are rebuilt;
            ' setting 3 with two columns gives three rows of two unset cells, each read as "".
            grdList.RowCount = 0
            mszData.Clear()
            mStatus.Clear()
            For i As Integer = 1 To value
                mszData.Add(New String(mszCols.Count - 1) {})
                mStatus.Add(Status.Idle)
            Next
            grdList.RowCount = value
        End Set
    End Property

    ' A cell by column name, in any case
    Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            ' Names match ignoring case; an unknown name gives index -1, and the indexing below
            ' then throws.
            Return Item(lRow, mszCols.FindIndex(Function(sz) String.Compare(sz, szCol, True) = 0))
        End Get
        Set(ByVal value As String)
            Item(lRow, mszCols.FindIndex(Function(sz) String.Compare(sz, szCol, True) = 0)) = value
        End Set
    End Property

    Property Item(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Get
            ' Appending "" turns a cell never set, which is Nothing, into "".
            Return mszData(lRow)(lCol) & ""
        End Get
        Set(ByVal value As String)
            mszData(lRow)(lCol) = value
            ' Invalidating only this cell makes the grid ask CellValueNeeded for its new value.
            grdList.InvalidateCell(lCol + 1, lRow)
        End Set
    End Property

    ' The current item
    Property ItemIndex() As Integer
        Get
            ' The row of the grid's current cell, -1 when there is none.
            Return grdList.CurrentCellAddress.Y
        End Get
        Set(ByVal value As Integer)
            ' Makes column 0 of that row the current cell, which also scrolls the row into view.
            grdList.CurrentCell = grdList(0, value)
        End Set
    End Property

    Property ItemStatus(ByVal lRow As Integer, Optional ByVal szText As String = "") As Status
        Get
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
            grdList.InvalidateCell(0, lRow)
        End Set
    End Property

    Function SelectedItems() As Integer()
        Dim lItems As New List(Of Integer)
        For Each row As DataGridViewRow In grdList.SelectedRows
            lItems.Add(row.Index)
        Next
        ' Sorted so callers get ascending row numbers whatever order the grid lists them in.
        lItems.Sort()
        Return lItems.ToArray()
    End Function

    ' Marks the current item as finished and moves to item lNext (-1: the following one).
    ' True when there is no such item.
    Function NextItem(ByVal lNext As Integer) As Boolean
        ' The current item is marked finished even when no next item follows: with 5 items and the
        ' current at 4, lNext -1 becomes 5 and True is returned.
        ItemStatus(ItemIndex) = Status.FinishedOK
        If lNext = -1 Then lNext = ItemIndex + 1
        If lNext >= ItemCount Then Return True
        ItemIndex = lNext
        Return False
    End Function

    Sub SetOptimalColWidth()
        grdList.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
    End Sub

    Private Sub grdList_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdList.CellValueNeeded
        ' Requests for rows beyond the lists, as can come during a rebuild, leave the cell empty.
        If e.RowIndex >= mszData.Count Then Exit Sub
        If e.ColumnIndex = 0 Then
            If mStatus(e.RowIndex) <> Status.Idle Then e.Value = mStatus(e.RowIndex).ToString()
        Else
            ' Grid column c reads data column c - 1.
            e.Value = mszData(e.RowIndex)(e.ColumnIndex - 1)
        End If
    End Sub
End Class
