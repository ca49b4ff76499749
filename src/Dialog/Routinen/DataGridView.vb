Namespace Dialog.Routinen
    Public Class DataGridView
        ''' <summary>
        ''' Moves every selected, non-frozen, committed row one position up, keeping those rows
        ''' selected and the current cell one row higher. A row directly below the frozen block
        ''' stays in place because it has nowhere to go.
        ''' </summary>
        Public Shared Sub MoveUp(ByVal dgv As System.Windows.Forms.DataGridView)
            Try
                If dgv.RowCount = 0 Then Return
                'Entfernbare Zeilen bestimmen
                Dim lstRows As New List(Of Integer)
                ' Counts the leading frozen rows by stopping at the first unfrozen one. A row
                ' whose index equals this count is already at the top of the movable area and is
                ' skipped.
                Dim intRowsNotDelAbove As Integer = 0
                For Each row As DataGridViewRow In dgv.Rows
                    If row.Frozen Then
                        intRowsNotDelAbove += 1
                    Else
                        Exit For
                    End If
                Next
                With dgv.SelectedRows
                    For x As Integer = 0 To .Count - 1
                        If .Item(x).Index > intRowsNotDelAbove AndAlso .Item(x).IsNewRow = False Then lstRows.Add(.Item(x).Index)
                    Next
                End With
                If lstRows.Count = 0 Then Return
                Dim rows() As Integer = lstRows.ToArray
                ' The ascending order matters. With rows 3 and 4 selected, row 3 goes to 2 first
                ' and then row 4 lands at 3, so the block moves together without the rows
                ' overtaking each other.
                Array.Sort(rows)
                Dim intFirstSelectedRow As Integer = -1
                Dim intFirstSelectedCol As Integer = -1
                If Not dgv.CurrentCell Is Nothing Then
                    intFirstSelectedRow = dgv.CurrentCell.RowIndex
                    intFirstSelectedCol = dgv.CurrentCell.ColumnIndex
                End If
                dgv.SuspendLayout()
                For x As Integer = 0 To rows.GetUpperBound(0)
                    ' Returning here still runs the Finally block, so the layout is resumed.
                    If rows(x) <= 0 Then Return
                    Dim tmpR As DataGridViewRow = dgv.Rows(rows(x))
                    dgv.Rows(rows(x)).Selected = False
                    ' The row object itself is removed and reinserted one index higher, so its
                    ' cells and values travel with it.
                    dgv.Rows.RemoveAt(rows(x))
                    dgv.Rows.Insert(rows(x) - 1, tmpR)
                Next
                'Row aktuelle Zelle setzen
                If intFirstSelectedRow > 0 Then dgv.CurrentCell = dgv.Rows(intFirstSelectedRow - 1).Cells(intFirstSelectedCol)
                ' Selection is reapplied only after the current cell has been set, so the moved
                ' rows end up selected at their new indexes.
                For x As Integer = 0 To rows.GetUpperBound(0)
                    dgv.Rows(rows(x) - 1).Selected = True
                Next
            Finally
                dgv.ResumeLayout()
            End Try
        End Sub
        ''' <summary>
        ''' Works like MoveUp in the other direction: it moves selected, non-frozen, committed rows
        ''' one position down and reselects them.
        ''' </summary>
        Public Shared Sub MoveDn(ByVal dgv As System.Windows.Forms.DataGridView)
            Try
                If dgv.RowCount = 0 Then Return
                'Entfernbare Zeilen bestimmen
                Dim lstRows As New List(Of Integer)
                With dgv.SelectedRows
                    For x As Integer = 0 To .Count - 1
                        If Not .Item(x).Frozen Then
                            If Not .Item(x).IsNewRow Then lstRows.Add(.Item(x).Index)
                        End If
                    Next
                End With
                If lstRows.Count = 0 Then Return
                Dim rows() As Integer = lstRows.ToArray
                Array.Sort(rows)
                Dim intFirstSelectedRow As Integer = -1
                Dim intFirstSelectedCol As Integer = -1
                If Not dgv.CurrentCell Is Nothing Then
                    intFirstSelectedRow = dgv.CurrentCell.RowIndex
                    intFirstSelectedCol = dgv.CurrentCell.ColumnIndex
                End If
                dgv.SuspendLayout()
                ' Counts the trailing positions a row may not move from: one for the last row,
                ' plus one for the new-entry row when users may add rows. For example, with 6 rows
                ' including the new-entry row, index 4 is the last data row, and 6 - 2 = 4 stops
                ' it.
                Dim intRowsNotIn As Integer = 1
                If dgv.AllowUserToAddRows Then intRowsNotIn += 1
                ' The descending order matters. With rows 3 and 4 selected, row 4 moves to 5
                ' before row 3 moves to 4, so the block stays contiguous.
                For x As Integer = rows.GetUpperBound(0) To 0 Step -1
                    If rows(x) >= dgv.RowCount - intRowsNotIn Then Return
                    Dim tmpR As DataGridViewRow = dgv.Rows(rows(x))
                    dgv.Rows(rows(x)).Selected = False
                    dgv.Rows.RemoveAt(rows(x))
                    dgv.Rows.Insert(rows(x) + 1, tmpR)
                Next
                'Row aktuelle Zelle setzen
                If intFirstSelectedRow < 0 OrElse intFirstSelectedRow >= dgv.RowCount - 1 Then
                Else
                    ' The current cell follows its row one step down unless it was unset or on the
                    ' last row.
                    dgv.CurrentCell = dgv.Rows(intFirstSelectedRow + 1).Cells(intFirstSelectedCol)
                End If
                For x As Integer = 0 To rows.GetUpperBound(0)
                    dgv.Rows(rows(x) + 1).Selected = True
                Next
            Finally
                dgv.ResumeLayout()
            End Try
        End Sub
        ''' <summary>
        ''' Deletes rows by mode. -2 removes all selected rows, and -1 removes the current cell's
        ''' row. Any index from 0 removes that row or, if too large, the last row, and values below
        ''' -2 change nothing. Returns False when no rows or no selection exist, otherwise mostly
        ''' True.
        ''' </summary>
        Public Shared Function DelItem(ByVal dgv As System.Windows.Forms.DataGridView, ByVal index As Integer) As Boolean
            If dgv.RowCount = 0 Then Return False
            With dgv.Rows
                Select Case index
                    Case Is < -2
                    Case -2
                        'Alle markierten Zeilen löschen
                        If dgv.SelectedRows.Count = 0 Then Return False
                        Dim rowI, colI As Integer
                        rowI = dgv.CurrentCell.RowIndex
                        colI = dgv.CurrentCell.ColumnIndex
                        ' Any exception during removal is caught and dropped, and the function
                        ' then still returns True.
                        Try
                            dgv.SuspendLayout()
                            ' The selected rows are taken first, as removing a row may clear the
                            ' selection. The uncommitted new-entry row cannot be removed and stays.
                            For Each row As DataGridViewRow In dgv.SelectedRows.Cast(Of DataGridViewRow).ToArray()
                                If Not row.IsNewRow Then .Remove(row)
                            Next
                            ' When deletion leaves no selection, the current cell is left
                            ' untouched. Otherwise it goes back to its old row and column, clamped
                            ' to the last row if the grid has shrunk below it.
                            If dgv.SelectedRows.Count = 0 Then
                                Return True
                            ElseIf rowI >= dgv.RowCount Then
                                dgv.CurrentCell = dgv.Rows(dgv.RowCount - 1).Cells(colI)
                            Else
                                dgv.CurrentCell = dgv.Rows(rowI).Cells(colI)
                            End If
                        Catch ex As Exception
                        Finally
                            dgv.ResumeLayout()
                        End Try
                    Case -1
                        If dgv.SelectedRows.Count = 0 Then Return False
                        Dim rowI, colI As Integer
                        rowI = dgv.CurrentCell.RowIndex
                        colI = dgv.CurrentCell.ColumnIndex
                        .RemoveAt(rowI)
                        ' Clamps to the new last row. For example, deleting row 4 of 5 leaves 4
                        ' rows, so the current cell moves to row 3. An empty grid gives -1, and
                        ' the function then returns False.
                        If rowI >= .Count Then rowI = .Count - 1
                        If rowI = -1 Then Return False
                        dgv.CurrentCell = dgv.Rows(rowI).Cells(colI)
                    Case Else
                        ' An index past the end removes the last row instead of failing.
                        If index >= .Count Then
                            .RemoveAt(.Count - 1)
                        Else
                            .RemoveAt(index)
                        End If
                End Select
            End With
            Return True
        End Function
    End Class
End Namespace
