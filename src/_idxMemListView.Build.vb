' Fills the bound list view from the table's records and builds each row. RebuildListView
' recreates the columns from the schema plus a trailing index column. It then walks the records in
' order, sets idx.Index to each one and calls AddRowsToListView, which formats the current
' idx._DataRow and appends the record index as the last cell. Along the way it fills _rowIndexMap
' with each record's row position, which the find members use later. PostRunListView runs on every
' exit except a rethrow and enables the context menu only when rows exist.
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms

Partial Public Class _idxMemListView
    ''' <summary>
    ''' Returns the number of rows shown, or -1 on cancel or failure. When FieldEnum is defined and
    ''' KeyValue is non-empty, only records whose field equals KeyValue get a row.
    ''' </summary>
    Friend Function RebuildListView(ByVal FieldEnum As Integer, ByVal KeyValue As String) As Integer
        ' Clears any cancel left over from an earlier run, so the loop only reacts to a request
        ' made during this one.
        Setup.CancelRequest = False
        With MyListview
            ' Without a sorter, new rows stay at the end, so the row just added is Items.Count - 1
            ' when _rowIndexMap is written below.
            .ListViewItemSorter = Nothing
            _rowIndexMap = New _idxMemSet
            Try
                .Clear()
                .View = View.Details
                .Columns.Clear()
                .Items.Clear()
                For fc As Integer = 0 To idx.Setup.CurrentTable._values.Count - 1
                    Dim FieldName As String = CStr(idx.Setup.CurrentTable._values(fc))
                    Dim FieldWidth As Integer = Val(idx.Setup.Schema._columnWidths(fc))
                    ' A field with an empty name gets no column, which moves every later column
                    ' one place left of its field number.
                    If FieldName <> String.Empty Then
                        ' The header keeps the type that a column-click sort uses: the explicit
                        ' data type, or the schema column type when the data type is -1.
                        Dim ch As ListColumnHeader = New ListColumnHeader(If(idx.Setup.Schema._columnDataTypes(fc) <> -1, idx.Setup.Schema._columnDataTypes(fc), idx.Setup.Schema._columnTypes(fc)))
                        If idx.Setup.Schema._columnTitles(fc) <> String.Empty Then
                            ch.Text = idx.Setup.Schema._columnTitles(fc)
                        Else
                            ch.Text = FieldName
                        End If
                        ch.TextAlign = HorizontalAlignment.Left
                        ch.Width = FieldWidth
                        .Columns.Add(ch)
                    End If
                Next
                Dim hd As ListColumnHeader = New ListColumnHeader(IdxMem.DataType.Numeric)
                hd.Text = ResourceStrings.GetString(771880786)
                hd.TextAlign = HorizontalAlignment.Left
                hd.Width = idx.ListView._indexColumnWidth
                ' _indexColumn is the position of the last column, for example 4 when four fields
                ' have columns.
                .Columns.Add(hd) : _indexColumn = .Columns.Count - 1 : Dim DesiredCount As Integer = idx.DataHolder.Count : Dim StartCount As Integer = DesiredCount
                ' With MaxRecords 100 and 500 records, records 0 to 99 are processed.
                If idx.ListView.Setup.MaxRecords > 0 And idx.ListView.Setup.MaxRecords < idx.DataHolder.Count Then
                    DesiredCount = idx.ListView.Setup.MaxRecords : StartCount = DesiredCount
                End If
                ' This pass only sizes the progress bar. With 100 records and 30 of them blank,
                ' DesiredCount becomes 70, but the main loop still walks all 100.
                If idx.ListView.Setup.SkipFieldIsBlank <> IdxMem.eField.FieldIsNotDefined Then
                    Dim NonBlankCount As Integer = 0
                    For X As Integer = 0 To DesiredCount - 1
                        idx.Index = X
                        If idx(idx.ListView.Setup.SkipFieldIsBlank) <> String.Empty Then NonBlankCount += 1
                    Next : DesiredCount = NonBlankCount
                End If
                Dim IncreaseValue As Integer = 0
                ' The interval is taken for DesiredCount - 1, so the position is updated every
                ' IncreaseValue shown records, and 0 means no updates.
                If idx.Progress.ProgressForm IsNot Nothing Then IncreaseValue = idx.Progress.ProgressInterval(DesiredCount - 1)

                Dim FirstIndex As Integer = -1
                Dim RecordCount As Integer = 0
                ' StartCount bounds the loop, so records past MaxRecords are never visited and get
                ' no map entry.
                For Y As Integer = 0 To StartCount - 1
                    idx.Index = Y : _rowIndexMap.Add(-1)
                    Dim SkipThisRecord = False
                    If idx.ListView.Setup.SkipFieldIsBlank <> IdxMem.eField.FieldIsNotDefined Then
                        If idx(idx.ListView.Setup.SkipFieldIsBlank) = String.Empty Then
                            SkipThisRecord = True
                        End If
                    End If
                    If FieldEnum <> IdxMem.eField.FieldIsNotDefined And KeyValue <> String.Empty Then
                        If idx(FieldEnum) <> KeyValue Then
                            SkipThisRecord = True
                        End If
                    End If
                    If Not SkipThisRecord Then
                        ' The first shown record's Index becomes current at the end.
                        ' It is -1 when nothing is shown.
                        If FirstIndex = -1 Then FirstIndex = idx.Index
                        RecordCount += 1
                        If IncreaseValue > 0 Then
                            If RecordCount Mod IncreaseValue = 0 Then
                                idx.Progress.ProgressPosition(RecordCount, DesiredCount - 1, False)
                            End If
                        End If
                        ' A record whose _DataRow has no fields is still counted but gets no row.
                        If idx._DataRow.Count > 0 Then
                            If AddRowsToListView() = -1 Then
                                PostRunListView() : Return -1
                            End If
                        End If
                        ' Records the row position of record Y. If records 0 and 2 are shown and
                        ' record 1 is skipped, the map reads 0, -1, 1.
                        _rowIndexMap(Y) = .Items.Count - 1
                    End If
                    ' At Y = 0, 500, 1000 and so on, DoEvents lets the form handle input, so a
                    ' handler can set Setup.CancelRequest while the loop runs.
                    If Y Mod 500 = 0 Then
                        Application.DoEvents()
                        If Setup.CancelRequest Then
                            Setup.CancelRequest = False
                            ' A cancelled run leaves an empty list rather than a partial one.
                            .Items.Clear()
                            PostRunListView()
                            Return -1
                        End If
                    End If
                Next : If IncreaseValue > 0 Then idx.Progress.ProgressPosition(DesiredCount - 1, DesiredCount - 1, True)
                ' MaxRecords is a one-shot limit; the next rebuild shows all records unless it is
                ' set again.
                idx.ListView.Setup.MaxRecords = 0
                ' The loop left idx.Index on the last visited record; this moves it back to the
                ' first shown one.
                idx.Index = FirstIndex : RebuildListView = RecordCount
                PostRunListView() : Exit Function
            Catch ex As Exception
                ' Outside debug mode, the exception is stored in idx.Debug.Exception and rethrown
                ' as an ApplicationException that carries only the message. In debug mode it is
                ' shown and -1 is returned.
                If Not idx.Debug.DebugMode Then
                    idx.Debug.Exception = ex
                    Throw New ApplicationException(ex.Message)
                End If
                ErrorLogger.ShowException(ex, String.Empty)
                PostRunListView()
                Return -1
            End Try
        End With
    End Function

    Private Sub PostRunListView()
        Try
            If _ContextMenu Is Nothing Then Exit Sub
            ' The menu is disabled on an empty list.
            If ListViewControl.Items.Count = 0 Then
                ContextMenu.Enabled = False
            Else
                ContextMenu.Enabled = True
            End If
        Catch ex As Exception
            If Not idx.Debug.DebugMode Then
                idx.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row from idx._DataRow. The first field becomes the item text, the rest
    ''' become sub-items, and the record index is appended as the last cell. Returns 0 on
    ''' success and -1 on failure. With an empty _DataRow there is no row to append to, so the
    ''' result is -1.
    ''' </summary>
    Friend Function AddRowsToListView() As Integer
        Dim LVLine As ListViewItem = Nothing
        With MyListview
            Dim FirstSet As Boolean = False
            Try
                ' Each field's format and type are looked up by field position, not by column
                ' position.
                For Count As Integer = 0 To idx._DataRow.Count - 1
                    Dim Value As String = CStr(idx._DataRow(Count))
                    ' Only fields with a format are parsed and rewritten; the others go in as
                    ' stored.
                    If idx.Setup.Schema._columnFormats(Count) <> String.Empty Then
                        Dim DataItem As IdxMem.DataType = idx.Setup.Schema._columnDataTypes(Count)
                        If DataItem = IdxMem.DataType.Guess Then DataItem = CType(idx.Setup.Schema._columnTypes(Count), IdxMem.DataType)
                        Dim DoubleValue As Double
                        Dim BooleanValue As Boolean
                        Dim ByteValue As Byte
                        Dim SingleValue As Single
                        Dim ShortValue As Short
                        Dim NumericValue As Long
                        Dim DateTimeValue As DateTime
                        Select Case DataItem
                            ' A failed TryParse leaves the default of zero, so the text abc with
                            ' format 0.00 shows as 0.00. The same happens in the other numeric
                            ' cases.
                            Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_ : Double.TryParse(Value, DoubleValue) : Value = DoubleValue.ToString(idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.Boolean_ : Boolean.TryParse(Value, BooleanValue) : Value = Format(BooleanValue, idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.Tiny : Byte.TryParse(Value, ByteValue) : Value = ByteValue.ToString(idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.Single_ : Single.TryParse(Value, SingleValue) : Value = SingleValue.ToString(idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.SmallInt : Short.TryParse(Value, ShortValue) : Value = ShortValue.ToString(idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.Numeric : Long.TryParse(Value, NumericValue) : Value = NumericValue.ToString(idx.Setup.Schema._columnFormats(Count))
                            Case IdxMem.DataType.DateTime, IdxMem.DataType.DateOnly, IdxMem.DataType.TimeOnly
                                ' An empty date stays empty. A non-empty value that does not parse
                                ' shows as DateTime.MinValue in the column format.
                                If Value <> String.Empty Then
                                    DateTime.TryParse(Value, DateTimeValue) : Value = DateTimeValue.ToString(idx.Setup.Schema._columnFormats(Count))
                                End If
                        End Select
                    End If
                    ' The first field creates the row through Items.Add; the later fields follow
                    ' as sub-items in field order.
                    If Not FirstSet Then
                        If Value <> String.Empty Then
                            LVLine = .Items.Add(Value)
                        Else
                            LVLine = .Items.Add(String.Empty)
                        End If
                    Else
                        If Value <> String.Empty Then
                            LVLine.SubItems.Add(Value)
                        Else
                            LVLine.SubItems.Add(String.Empty)
                        End If
                    End If
                    FirstSet = True
                Next
                ' The index cell lands at position _DataRow.Count. That is the _indexColumn
                ' position only when every field has a column.
                LVLine.SubItems.Add(idx.Index.ToString)
            Catch ex As Exception
                If Not idx.Debug.DebugMode Then
                    idx.Debug.Exception = ex
                    Throw New ApplicationException(ex.Message)
                End If
                ErrorLogger.ShowException(ex, String.Empty)
                Return -1
            End Try
        End With
    End Function

    ''' <summary>
    ''' Requires a list view, Setup.IsClosed True and Setup.IsLoading False. A failed check is
    ''' reported and caught here, so the caller keeps running. ResetIndexPostion True moves the
    ''' GetSelectedIndexes cursor back to the first selected row, but only when every check passes.
    ''' </summary>
    Friend Sub CheckPreconditions(ByVal CallingProcedure As String, ByVal ResetIndexPostion As Boolean)
        Try
            If MyListview Is Nothing Then Throw New Exception(CallingProcedure + ResourceStrings.GetString(771880822))
            If Not idx.Setup.IsClosed Then Throw New ApplicationException(ResourceStrings.GetString(771880660) + CallingProcedure)
            If idx.Setup.IsLoading Then Throw New ApplicationException(CallingProcedure + ResourceStrings.GetString(771880469))
            If ResetIndexPostion Then _SelectedIndex = 0
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

End Class
