' Provides the public members for filling, querying and changing the bound list view of an IdxMem
' table. Loads go through RebuildListView, and syncs copy between the list rows and DataHolder.
' Lookups find a row by the record index stored in its trailing _indexColumn cell, mostly through
' FindRowIndex and _rowIndexMap. Most members call CheckPreconditions first and raise
' _idxMemHandlingEvent while they work. Those that pass True reset the GetSelectedIndexes cursor,
' so calling them in the middle of a multi-selection walk restarts it. Several selection and
' lookup members throw while _isStale is True, and loads, clears and syncs set it to False.
Partial Public Class _idxMemListView
    ''' <summary>
    ''' Rebuilds the list from all records with no key filter. Returns -1 on failure or cancel.
    ''' Setup.IsLoading is cleared first because CheckPreconditions reports an error
    ''' while it is set.
    ''' </summary>
    Public Function Load() As Integer
        Try
            idx.Setup.IsLoading = False
            CheckPreconditions(ResourceStrings.GetString(771870592), True)
            _idxMemHandlingEvent = True
            With MyListview
                ' Marks the list as holding all records rather than a key-filtered subset.
                _ReloadFromLoadUsingKey = False
                ' FieldIsNotDefined with an empty key turns the filter off. On success the result
                ' stays 0, because the row count from RebuildListView is not passed back.
                If RebuildListView(IdxMem.eField.FieldIsNotDefined, String.Empty) = -1 Then
                    Return -1
                End If
                _isStale = False
                _idxMemHandlingEvent = False
            End With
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
    ''' Cursor into SelectedItems for GetSelectedIndexes; -1 means the next call starts at the first
    ''' selected row.
    ''' </summary>
    Private _SelectedIndex As Integer = -1
    ''' <summary>
    ''' Returns the row position of the first selected row, or -1 when nothing is selected; it does
    ''' not read the record index.
    ''' </summary>
    Public Function GetSelectedPosition() As Integer
        GetSelectedPosition = -1
        Try
            CheckPreconditions(ResourceStrings.GetString(771870629), Nothing)
            If MyListview Is Nothing Then
                Throw New Exception(ResourceStrings.GetString(771870680))
            End If
            If MyListview.SelectedItems.Count = 0 Then Return -1

            If MyListview.SelectedItems.Count > 0 Then
                Return MyListview.SelectedItems(0).Index
            End If
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            _SelectedIndex = -1
        End Try
    End Function

    ''' <summary>
    ''' Each call returns the record index held in one selected row's index cell. With
    ''' Single_Selection every call returns the first selected row. Otherwise successive calls walk
    ''' the selection: for selected rows holding records 7, 2 and 9 they return 7, 2, 9, then -1,
    ''' and the next call starts again at 7.
    ''' </summary>
    Public Function GetSelectedIndexes(ByVal SelectionType As IdxMem.Selection_Type) As Integer
        GetSelectedIndexes = -1
        Try
            ' Passing Nothing means False, so the cursor is kept between calls.
            CheckPreconditions(ResourceStrings.GetString(771870629), Nothing)
            If MyListview Is Nothing Then
                Throw New Exception(ResourceStrings.GetString(771870680))
            End If
            If MyListview.SelectedItems.Count = 0 Then
                _SelectedIndex = -1
                Return _SelectedIndex
            End If
            ' The cursor has passed the last selected row, so the call returns -1 and the next
            ' call starts over.
            If _SelectedIndex > MyListview.SelectedItems.Count - 1 Then
                _SelectedIndex = -1
                Return _SelectedIndex
            End If
            If _SelectedIndex = -1 Then
                _SelectedIndex = 0
            End If
            ' Val gives 0 for a non-numeric index cell.
            GetSelectedIndexes = Val(MyListview.SelectedItems(_SelectedIndex).SubItems(_indexColumn).Text)
            _SelectedIndex += 1
            If SelectionType = IdxMem.Selection_Type.Single_Selection Then
                _SelectedIndex = -1
            End If
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            _SelectedIndex = -1
        End Try
    End Function

    ''' <summary>
    ''' Shows only the records whose field FieldEnumKey equals KeyValue; an empty KeyValue shows all
    ''' records. Returns -1 on failure or cancel, otherwise 0.
    ''' </summary>
    Public Function LoadUsingKey(ByVal FieldEnumKey As Integer, ByVal KeyValue As String) As Integer
        Try
            idx.Setup.IsLoading = False
            CheckPreconditions(ResourceStrings.GetString(771870572), True)
            _idxMemHandlingEvent = True
            If RebuildListView(FieldEnumKey, KeyValue) = -1 Then
                Return -1
            End If
            ' This is set only after a successful rebuild, so a failed filtered load keeps the
            ' earlier mode flag.
            _ReloadFromLoadUsingKey = True
            _isStale = False
            _idxMemHandlingEvent = False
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
    ''' Clear the ListView and add clear the internal memory table for this object
    ''' </summary>
    Public Function ClearListView() As Boolean
        Try
            ClearListView = True
            idx.Setup.IsLoading = False
            CheckPreconditions(ResourceStrings.GetString(771870345), True)
            _idxMemHandlingEvent = True
            ' Empties the record store itself, so a later Load has nothing to show. Items.Clear
            ' removes only rows, so the columns stay.
            idx.DataHolder = New _idxMemSet
            idx._DataIndex = New _idxMemSet : idx._NumberOfRows = 0
            idx.ListView.MyListview.Items.Clear()
            _isStale = False
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clear the ListView but do not add clear the internal memory table for this object
    ''' </summary>
    Public Function ClearListViewOnly() As Boolean
        Try
            ClearListViewOnly = True
            idx.Setup.IsLoading = False
            CheckPreconditions(ResourceStrings.GetString(771870371), True)
            _idxMemHandlingEvent = True
            ' DataHolder is untouched, so Load can show these records again.
            ListViewControl.Items.Clear()
            _isStale = False
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces DataHolder and _DataIndex with one record per row of ExternalListView. Returns
    ''' the record count.
    ''' </summary>
    Public Function SyncFromListView(ByVal ExternalListView As ListView) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771870425), True)
            _idxMemHandlingEvent = True
            ' _isStale is cleared before the load, so it stays False even if the load fails.
            _isStale = False
            ' Every cell of an outside list becomes a field, including its last cell.
            SyncFromListView = LoadRecordsFromListView(ExternalListView)
            _idxMemHandlingEvent = False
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
    ''' Reads this object's own list, leaving out the trailing index cell of each row, so each
    ''' record holds the table's fields only.
    ''' </summary>
    Public Function SyncFromListView() As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771870425), True)
            _idxMemHandlingEvent = True
            _isStale = False
            SyncFromListView = LoadRecordsFromListView(ListViewControl)
            _idxMemHandlingEvent = False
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
    ''' Rebuilds the rows from DataHolder through Load, which runs its own checks and sets IsLoading
    ''' to False. Returns Load's result.
    ''' </summary>
    Public Function SyncToListView() As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771870222), True)
            _idxMemHandlingEvent = True
            _isStale = False
            SyncToListView = Load()
            _idxMemHandlingEvent = False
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
    ''' Appends the current idx._DataRow as one row at the end without a rebuild, then appends
    ''' idx.Index to _rowIndexMap. The key filter and SkipFieldIsBlank are not applied.
    ''' </summary>
    Public Function AddFromidxMem() As Boolean
        Try
            AddFromidxMem = True
            CheckPreconditions(ResourceStrings.GetString(771870249), True)
            If ListViewControl Is Nothing Then
                Throw New Exception(ResourceStrings.GetString(771870275))
            End If
            _idxMemHandlingEvent = True
            If AddRowsToListView() = -1 Then
                Return False
            End If
            _rowIndexMap.Add(idx.Index)
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the row whose index cell equals idx.Index; DataHolder and _rowIndexMap are not
    ''' changed. Returns False when idx.Index is negative or no row matches.
    ''' </summary>
    Public Function DeleteItemAtIndex() As Boolean
        Try
            CheckPreconditions(ResourceStrings.GetString(771870191), True)
            _idxMemHandlingEvent = True
            If idx.Index >= 0 Then
                Dim Found As Boolean = False
                Dim FoundItem As ListViewItem = Nothing
                Dim SearchIndex As Integer
                Dim StartIndex As Integer = 0
                SearchIndex = idx.Index
                Do Until Found
                    ' With sub-items included, FindItemWithText returns the first row at or after
                    ' StartIndex that has any cell beginning with the text, ignoring case. A
                    ' search for 1 can therefore hit a row whose first cell is 15 and whose index
                    ' cell is 8, so each hit is checked below.
                    FoundItem = MyListview.FindItemWithText(SearchIndex.ToString, True, StartIndex)
                    If FoundItem Is Nothing Then
                        Found = False
                        Exit Do
                    End If
                    ' The cell text is converted to a number for this Integer comparison.
                    If SearchIndex = FoundItem.SubItems(_indexColumn).Text Then
                        Found = True
                        Exit Do
                    End If
                    ' Resuming after the hit keeps the search from returning the same row again;
                    ' passing the last row ends it as not found.
                    StartIndex = FoundItem.Index + 1
                    If StartIndex >= MyListview.Items.Count Then
                        Exit Do
                    End If
                Loop
                If Found Then
                    MyListview.Items.Remove(FoundItem)
                    DeleteItemAtIndex = True
                End If
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies idx._DataRow into the first cells of the row for idx.Index. Rows built by
    ''' AddRowsToListView hold _DataRow.Count cells before the index cell, so the index cell is
    ''' kept.
    ''' </summary>
    Public Function UpdateItemAtIndex() As Boolean
        Try
            ' False keeps the GetSelectedIndexes cursor, unlike most members here.
            CheckPreconditions(ResourceStrings.GetString(771869957), False)
            _idxMemHandlingEvent = True
            If idx.Index >= 0 Then
                Dim Found As Boolean = False
                Dim FoundItem As ListViewItem = Nothing
                Dim SearchIndex As Integer
                Dim StartIndex As Integer = 0
                SearchIndex = idx.Index
                Do Until Found
                    ' Uses the same prefix search and index-cell check as DeleteItemAtIndex.
                    FoundItem = MyListview.FindItemWithText(SearchIndex.ToString, True, StartIndex)
                    If FoundItem Is Nothing Then
                        Found = False
                        Exit Do
                    End If
                    If SearchIndex = FoundItem.SubItems(_indexColumn).Text Then
                        Found = True
                        Exit Do
                    End If
                    StartIndex = FoundItem.Index + 1
                    If StartIndex >= MyListview.Items.Count Then
                        Exit Do
                    End If
                Loop
                If Found Then
                    For Y As Integer = 0 To idx._DataRow.Count - 1
                        ' Values are written raw. The column formats that AddRowsToListView
                        ' applies are not used, so a formatted column shows the stored text after
                        ' an update.
                        FoundItem.SubItems(Y).Text = idx._DataRow(Y)
                    Next
                    UpdateItemAtIndex = True
                End If
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The result comes from FindRowIndex with ReturnListViewIndex False: the row position
    ''' stored in _rowIndexMap for the found record. FindRowIndex runs its full uppercase scan
    ''' only when IgnoreCase is True.
    ''' </summary>
    Public Function FindIndex(ByVal FieldENum As Integer, ByVal SearchString As String, ByVal IgnoreCase As Boolean) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771870007), True)
            ' Field numbers run from 0 to CurrentTable._values.Count - 1. -1 is rejected.
            If FieldENum = IdxMem.eField.FieldIsNotDefined Then
                Throw New Exception(ResourceStrings.GetString(771871739))
            End If
            If FieldENum > idx.Setup.CurrentTable._values.Count - 1 Then
                Throw New Exception(ResourceStrings.GetString(771870037) + FieldENum.ToString + ResourceStrings.GetString(771871387) & idx.Setup.CurrentTable._values.Count)
            End If
            _idxMemHandlingEvent = True
            ' The field number is used as the column number, which matches only while every
            ' earlier field has a column.
            FindIndex = FindRowIndex(ListViewControl, FieldENum, SearchString, False, IgnoreCase)
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Always passes IgnoreCase True, so the fallback scan runs.
    ''' </summary>
    Public Function FindIndex(ByVal ExternalListView As ListView, ByVal FieldENum As Integer, ByVal SearchString As String) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771870007), True)
            If FieldENum = IdxMem.eField.FieldIsNotDefined Then
                Throw New Exception(ResourceStrings.GetString(771871739))
            End If
            If FieldENum > idx.Setup.CurrentTable._values.Count - 1 Then
                Throw New Exception(ResourceStrings.GetString(771870037) + FieldENum.ToString + ResourceStrings.GetString(771871387) & idx.Setup.CurrentTable._values.Count)
            End If
            _idxMemHandlingEvent = True
            FindIndex = FindRowIndex(ExternalListView, FieldENum, SearchString, False, True)
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the same search as FindIndex but returns the found row's current position in the list,
    ''' not a _rowIndexMap entry.
    ''' </summary>
    Public Function FindListViewIndex(ByVal FieldENum As Integer, ByVal SearchString As String, ByVal IgnoreCase As Boolean) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771869864), True)
            If FieldENum = IdxMem.eField.FieldIsNotDefined Then
                Throw New Exception(ResourceStrings.GetString(771871739))
            End If
            If FieldENum > idx.Setup.CurrentTable._values.Count - 1 Then
                Throw New Exception(ResourceStrings.GetString(771869918) + FieldENum.ToString + ResourceStrings.GetString(771871387) & idx.Setup.CurrentTable._values.Count)
            End If
            _idxMemHandlingEvent = True
            FindListViewIndex = FindRowIndex(ListViewControl, FieldENum, SearchString, True, IgnoreCase)
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    Public Function FindListViewIndex(ByVal ExternalListView As ListView, ByVal FieldENum As Integer, ByVal SearchString As String) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771869864), True)
            If FieldENum = IdxMem.eField.FieldIsNotDefined Then
                Throw New Exception(ResourceStrings.GetString(771871739))
            End If
            If FieldENum > idx.Setup.CurrentTable._values.Count - 1 Then
                Throw New Exception(ResourceStrings.GetString(771869918) + FieldENum.ToString + ResourceStrings.GetString(771871387) & idx.Setup.CurrentTable._values.Count)
            End If
            _idxMemHandlingEvent = True
            FindListViewIndex = FindRowIndex(ExternalListView, FieldENum, SearchString, True, True)
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Returns the text in column FieldENum of the selected row; the result is empty when no row or
    ''' more than one row is selected.
    ''' </summary>
    Public Function GetSelectedField(ByVal FieldENum As Integer) As String
        GetSelectedField = String.Empty
        Try
            CheckPreconditions(ResourceStrings.GetString(771869741), True)
            ' The Finally lowers the flag on every path, including the field checks that throw.
            _idxMemHandlingEvent = True
            If FieldENum = IdxMem.eField.FieldIsNotDefined Then
                Throw New Exception(ResourceStrings.GetString(771871739))
            End If
            If FieldENum > idx.Setup.CurrentTable._values.Count - 1 Then
                Throw New Exception(ResourceStrings.GetString(771869791) + FieldENum.ToString + ResourceStrings.GetString(771871387) & idx.Setup.CurrentTable._values.Count)
            End If
            GetSelectedField = GetSelectedCellText(ListViewControl, FieldENum)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return String.Empty
        Finally
            _idxMemHandlingEvent = False
        End Try
    End Function

    ''' <summary>
    ''' Uses Setup.ValidateAccess instead of CheckPreconditions, so _SelectedIndex is not reset. Returns
    ''' False when that check fails or the list view is missing.
    ''' </summary>
    Public Function ClearSelection() As Boolean
        Try
            If Not idx.Setup.ValidateAccess(ResourceStrings.GetString(771879838), False) Then
                Return False
            End If
            ClearSelection = True
            _idxMemHandlingEvent = True
            Try
                ' A missing list view is reported here and returns False without reaching the
                ' outer handler, so it is never rethrown.
                If MyListview Is Nothing Then
                    Throw New ApplicationException(ResourceStrings.GetString(771879867))
                End If
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
                Return False
            End Try
            MyListview.SelectedItems.Clear()
            _idxMemHandlingEvent = False
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects the row holding the current record, scrolls it into view and returns it. Returns
    ''' Nothing when no row shows the record or a check fails. With Single_Selection the old
    ''' selection is cleared first; other types add to it.
    ''' </summary>
    Public Function SetSelectionAtIndex(ByVal SelectionType As IdxMem.Selection_Type) As ListViewItem
        Dim ListViewSelectionItem As ListViewItem = Nothing
        Try
            Dim SearchIndex As Integer = -1
            CheckPreconditions(ResourceStrings.GetString(771879725), True)
            ' idx.Index must be below idx.Count.
            If idx.Index > idx.Count - 1 Then
                Throw New ApplicationException(ResourceStrings.GetString(771879745))
            End If
            If SelectionType = IdxMem.Selection_Type.Single_Selection Then
                ClearSelection()
            End If
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771879612))
            End If
            _idxMemHandlingEvent = True
            If idx.ListView.MyListview.Items.Count > 0 Then
                ' Column CurrentTable._values.Count is the index column when every field name is
                ' non-empty, since only those fields get columns.
                SearchIndex = FindRowIndex(idx.ListView.MyListview, idx.Setup.CurrentTable._values.Count, idx.Index.ToString, True, True)
                ' ReturnListViewIndex True gives the row's current position, which is what Items
                ' needs after a column sort.
                If SearchIndex > -1 Then
                    MyListview.Items(SearchIndex).Selected = True
                    If MyListview.SelectedItems.Count > 0 Then
                        ' EnsureVisible scrolls to the first selected row; with Single_Selection
                        ' that is the row just selected.
                        MyListview.SelectedItems(0).EnsureVisible()
                        ListViewSelectionItem = MyListview.Items(SearchIndex)
                    End If
                End If
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return Nothing
        End Try
        Return ListViewSelectionItem
    End Function

    ''' <summary>
    ''' Selects row ListViewIndex without clearing other selected rows and makes its record current.
    ''' Returns -1 when the row is out of range or a check fails.
    ''' </summary>
    Public Function SetSelectionAtListViewIndex(ByVal ListViewIndex As Integer) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771879462), True)
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771879506))
            End If
            ' Count is the number of rows, so 0 to Count - 1 are the valid positions.
            If ListViewIndex < 0 Or ListViewIndex > Count - 1 Then
                Return -1
            End If
            _idxMemHandlingEvent = True
            MyListview.Items(ListViewIndex).Selected = True
            ' Makes the record shown in that row current. The result is the resulting
            ' Index.
            GetIndex(ListViewIndex)
            SetSelectionAtListViewIndex = idx.Index
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Treats idx.Index as a row position, so it returns the current record's row only while rows
    ''' are in record order with none skipped. An index past the last row ends in the catch and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetItemAtIndexSyncronized() As ListViewItem
        Try
            CheckPreconditions(ResourceStrings.GetString(771879380), True)
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771879170))
            End If
            _idxMemHandlingEvent = True
            GetItemAtIndexSyncronized = MyListview.Items(idx.Index)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return Nothing
        Finally
            _idxMemHandlingEvent = False
        End Try
    End Function

    ''' <summary>
    ''' Finds the current record by its index cell and returns its row, or Nothing when it has no
    ''' row.
    ''' </summary>
    Public Function GetItemAtIndex() As ListViewItem
        Try
            CheckPreconditions(ResourceStrings.GetString(771879046), True)
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771879073))
            End If
            _idxMemHandlingEvent = True
            Dim SearchIndex As Integer
            ' ReturnListViewIndex False maps the found record through _rowIndexMap to the position
            ' it received in the last rebuild.
            SearchIndex = FindRowIndex(MyListview, _indexColumn, idx.Index.ToString, False, True)
            If SearchIndex > -1 Then
                GetItemAtIndex = MyListview.Items(SearchIndex)
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the record index stored in row ListViewRow, makes it current and returns it. Returns
    ''' -1 for a row out of range.
    ''' </summary>
    Public Function GetIndex(ByVal ListViewRow As Integer) As Integer
        Try
            CheckPreconditions(ResourceStrings.GetString(771878958), True)
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771878991))
            End If
            If ListViewRow < 0 Or ListViewRow > Count - 1 Then
                Return -1
            End If
            Try
                ' Val gives 0 for non-numeric text. The inner handler turns read errors into -1
                ' without reporting them.
                GetIndex = Val(MyListview.Items(ListViewRow).SubItems(_indexColumn).Text)
                idx.Index = GetIndex
                Exit Function
            Catch ex As Exception
                Return -1
            End Try
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns True when some row's index cell holds the current idx.Index.
    ''' </summary>
    Public Function CheckExists() As Boolean
        CheckExists = False
        Try
            CheckPreconditions(ResourceStrings.GetString(771880866), True)
            If _isStale Then
                Throw New ApplicationException(ResourceStrings.GetString(771880926))
            End If
            _idxMemHandlingEvent = True
            Dim SearchIndex As Integer
            SearchIndex = FindRowIndex(MyListview, _indexColumn, idx.Index.ToString, False, True)
            If SearchIndex > -1 Then
                CheckExists = True
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts rows in the list, not records; returns -1 when there is no list view.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Try
                CheckPreconditions(ResourceStrings.GetString(771880752), True)
                Count = MyListview.Items.Count
                Return Count
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The index column always goes back to _indexColumnWidth. When Setup.ForbidResize is set,
    ''' every other column is held at its schema width, looked up by column position.
    ''' </summary>
    Friend Sub OnColumnWidthChanging(ByVal sender As Object, ByVal e As ColumnWidthChangingEventArgs)
        Try
            _idxMemHandlingEvent = True
            If e.ColumnIndex = _indexColumn Then
                e.NewWidth = _indexColumnWidth
                ' Cancel stops the drag from changing the width.
                e.Cancel = True
            ElseIf Setup.ForbidResize Then
                e.NewWidth = idx.Setup.Schema._columnWidths(e.ColumnIndex)
                e.Cancel = True
            End If
            _idxMemHandlingEvent = False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

End Class
