' Reads list view rows back into the table and searches rows by cell text. LoadRecordsFromListView
' rebuilds DataHolder from a list view's cells. FindRowIndex finds a row by the value of one cell
' and returns either the row's position or a position mapped through the index cell and
' _rowIndexMap. GetSelectedCellText reads one cell of the single selected row. The search relies
' on _indexColumn and _rowIndexMap as RebuildListView last set them.
Partial Public Class _idxMemListView

    ''' <summary>
    ''' Builds one record per row. Each cell text becomes a field in column order; the table's own
    ''' list leaves out its trailing index cell. _DataIndex gets one Nothing per row so both sets
    ''' stay the same length. An empty list view gives 0 records.
    ''' </summary>
    Friend Function LoadRecordsFromListView(ByRef ExternalListView As ListView) As Integer
        Try
            idx.DataHolder = New _idxMemSet
            idx._DataIndex = New _idxMemSet
            Dim Count As Integer
            Dim SubCount As Integer
            Dim LVSI As _idxMemSet
            Dim LVLine As ListViewItem
            For Count = 0 To ExternalListView.Items.Count - 1
                LVSI = New _idxMemSet
                LVLine = ExternalListView.Items(Count)
                ' For this object's own list the bound is Count - 2, which drops the index cell: a
                ' row of 3 fields plus the index has 4 cells and yields fields 0 to 2. An outside
                ' list uses Count - 1 and keeps every cell.
                For SubCount = 0 To LVLine.SubItems.Count - If(ExternalListView Is ListViewControl, 2, 1)
                    LVSI.Add(LVLine.SubItems(SubCount).Text)
                Next
                idx.DataHolder.Add(LVSI)
                idx._DataIndex.Add(Nothing)
            Next

            ' The count is also stored as _NumberOfRows.
            LoadRecordsFromListView = idx.DataHolder.Count
            idx._NumberOfRows = idx.DataHolder.Count
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 when idx.Index is negative or not below _rowIndexMap.Count, when the list is
    ''' empty, or when no row matches. The entry check tests the current record, not the searched
    ''' value.
    ''' </summary>
    Friend Function FindRowIndex(ByVal ExternalListView As ListView, ByVal ListViewSubItemIndex As Integer, ByVal Value As String, ByVal ReturnListViewIndex As Boolean, ByVal IgnoreCase As Boolean) As Integer
        FindRowIndex = -1
        Try
            If idx.Index < 0 Then
                Exit Function
            End If
            Dim Found As Boolean = False
            Dim LVLine As ListViewItem = Nothing
            Dim SearchIndex As Integer = 0
            If idx.Index < _rowIndexMap.Count And ExternalListView.Items.Count > 0 Then
                Do Until Found
                    ' FindItemWithText matches any cell that begins with Value, ignoring case. A
                    ' hit is accepted only when its chosen cell equals Value exactly; otherwise
                    ' the search resumes after it.
                    LVLine = ExternalListView.FindItemWithText(Value, True, SearchIndex)
                    If LVLine Is Nothing Then
                        Exit Do
                    End If
                    If Value = LVLine.SubItems(ListViewSubItemIndex).Text Then
                        Found = True
                        Exit Do
                    End If
                    SearchIndex = LVLine.Index + 1
                    If SearchIndex >= ExternalListView.Items.Count Then
                        Exit Do
                    End If
                Loop
                ' The fallback compares uppercased text in every row, so a value that differs only
                ' in case is still found.
                If Not Found And IgnoreCase Then
                    For J As Integer = 0 To ExternalListView.Items.Count - 1
                        If ExternalListView.Items(J).SubItems(ListViewSubItemIndex).Text.ToUpper = Value.ToUpper Then
                            LVLine = ExternalListView.Items(J)
                            Found = True
                            Exit For
                        End If
                    Next
                End If
                If Found Then
                    If Not ReturnListViewIndex Then
                        ' The record index in the index cell selects a _rowIndexMap entry: index
                        ' cell 42 with _rowIndexMap(42) = 17 returns 17.
                        FindRowIndex = Val(LVLine.SubItems(_indexColumn).Text)
                        FindRowIndex = _rowIndexMap(FindRowIndex)
                    Else
                        FindRowIndex = LVLine.Index
                    End If
                End If
            End If
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    Friend Function GetSelectedCellText(ByRef ExternalListView As ListView, ByVal SubItemIndex As Integer) As String
        GetSelectedCellText = String.Empty
        Try
            With ExternalListView.SelectedItems
                ' Zero selected rows or several selected rows give an empty string.
                If .Count <> 1 Then Exit Function
                Dim LVLine As ListViewItem = .Item(0)
                GetSelectedCellText = LVLine.SubItems(SubItemIndex).Text
            End With
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Function

End Class
