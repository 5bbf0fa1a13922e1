Public Class _idxMemData
    Private _idxMem As IdxMem
    Friend _savedRows As _idxMemSet
    Friend _savedIndex As Integer = 0
    Friend CloseForRead As Boolean = False
    Private _isWritten As Boolean = False

    Friend Sub New(ByVal sender As IdxMem)
        _idxMem = sender
    End Sub

    ''' <summary>
    ''' The rows are copied in their existing order into a new holder. Every _DataIndex entry is
    ''' reset to Nothing while the list keeps its length.
    ''' </summary>
    Private Sub _sortAlphabetically(ByRef NewDataHolder As _idxMemSet)
        Try
            If Not Me._idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872575), False) Then
                Return
            End If

            NewDataHolder = New _idxMemSet
            For i As Integer = 0 To _idxMem.DataHolder.Count - 1
                NewDataHolder.Add(_idxMem.DataHolder(i))
            Next
            _idxMem.DataHolder = NewDataHolder
            For i As Integer = 0 To _idxMem._DataIndex.Count - 1
                _idxMem._DataIndex(i) = Nothing
            Next
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count

            _idxMem.Lookup._needsSort = True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    Public Function Add() As Boolean
        ' Adds a blank row at the end of the data holder
        Try
            Add = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872607), False) Then
                Add = False
                Exit Function
            End If

            _idxMem._NewDataRow = New _idxMemSet

            ' add a blank row into the DataHolder
            For i As Integer = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                ' A blank cell takes the column's type value when that value's text is non-empty,
                ' otherwise an empty string.
                If _idxMem.Setup.Schema._columnDefaults(i).ToString <> String.Empty Then
                    ' A Type was specified, so add this data type into the DataHolder
                    _idxMem._NewDataRow.Add(_idxMem.Setup.Schema._columnDefaults(i))
                Else
                    ' Data Type was not specified as yet, so just add an empty string data to the DataHolder
                    _idxMem._NewDataRow.Add(String.Empty)
                End If


            Next
            _idxMem.DataHolder.Add(_idxMem._NewDataRow)
            ' _DataIndex holds one entry per row, so every add, insert and remove on DataHolder is
            ' paired with one here.
            _idxMem._DataIndex.Add(Nothing)
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count
            ' The new row becomes the current row.
            _idxMem.Index = _idxMem.DataHolder.Count - 1
            _idxMem.ListView._isStale = False
            _idxMem.Lookup._needsSort = True
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Add = False
        End Try
    End Function

    Public Function DeleteAtIndex() As Boolean
        ' Removes the entire row that the index is pointed to
        Try
            DeleteAtIndex = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872617), True) Then
                DeleteAtIndex = False
                Exit Function
            End If

            ' The row is set to Nothing rather than removed, so every later row keeps its
            ' position. The hole still counts in _NumberOfRows until ReIndex compacts it out.
            _idxMem.DataHolder.Item(_idxMem.Index) = Nothing
            ' Index is kept as the row that needs deletion.
            _idxMem.Setup._editIndexNeedsDeletion = _idxMem.Index
            _idxMem.Setup._editIsDeleted = True
            _idxMem.Setup._editPendingUpdate = True
            _idxMem.ListView._isStale = False
            _idxMem.Lookup._needsSort = True
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            DeleteAtIndex = False
        End Try
    End Function

    Public Function InsertBeforeIndex(ByVal CopyIndexedData As Boolean) As Boolean
        ' Inserts a new row into the DataHolder at the point indicated by the index
        ' CopyIndexData = True ... copies data that is being pointed to by the index on insertion
        ' CopyIndexedData = False ... copies empty data into the index point during up insertion
        Try
            InsertBeforeIndex = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872393), True) Then
                InsertBeforeIndex = False
                Exit Function
            End If

            ' Inserting into an empty table is rejected. Use Add for the first row.
            If _idxMem.DataHolder.Count = 0 Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771872421))
            ElseIf _idxMem.Index < 0 Or _idxMem.Index > _idxMem.Count Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771872259))
            End If

            Dim NewDataRow As _idxMemSet

            NewDataRow = New _idxMemSet
            For i As Integer = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                If CopyIndexedData Then
                    ' This reads the current row before the insert. Once the insert runs, Index
                    ' points at the new row instead.
                    NewDataRow.Add(_idxMem._DataRow(i))

                Else
                    If _idxMem.Setup.Schema._columnDefaults(i).ToString <> String.Empty Then
                        ' A Type was specified, so add this data type into the DataHolder
                        NewDataRow.Add(_idxMem.Setup.Schema._columnDefaults(i))
                    Else
                        ' Data Type was not specified as yet, so just add an empty string data to the DataHolder
                        NewDataRow.Add(String.Empty)
                    End If

                End If
            Next

            ' add the modified row to the DataHolder
            _idxMem.DataHolder.Insert(_idxMem.Index, NewDataRow)
            ' The insert shifts the old current row and all rows after it down by one.
            _idxMem._DataIndex.Insert(_idxMem.Index, Nothing)
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count
            ' The new row is made current again after the insert.
            _idxMem._DataRow = CType(_idxMem.DataHolder(_idxMem.Index), _idxMemSet)
            _idxMem.Setup._editPendingUpdate = True
            _idxMem.ListView._isStale = False
            _idxMem.Lookup._needsSort = True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            InsertBeforeIndex = False
        End Try
    End Function

    Public Function DeleteLastEntry() As Boolean
        ' Removes the last row entry in the DataHolder
        Try
            DeleteLastEntry = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872366), False) Then
                DeleteLastEntry = False
                Exit Function
            End If

            ' On an empty table RemoveAt(-1) throws, and the method returns False.
            _idxMem.DataHolder.RemoveAt(_idxMem.DataHolder.Count - 1)
            ' The last _DataIndex entry is removed in step with its row.
            _idxMem._DataIndex.RemoveAt(_idxMem._DataIndex.Count - 1)
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count
            _idxMem.ListView._isStale = False
            _idxMem.Lookup._needsSort = True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            DeleteLastEntry = False
        End Try
    End Function

    ''' <summary>
    ''' This compacts out the Nothing rows left by DeleteAtIndex. It keeps each row's _DataIndex
    ''' entry beside it so the two lists stay the same length and in step.
    ''' </summary>
    Public Function ReIndex() As Boolean
        ' Reindex deletes empty rows that resulted from using the DeleteAtIndex method

        Try
            ReIndex = True
            ' The deleted flag is cleared before the setup check, so it is reset even when that
            ' check fails.
            _idxMem.Setup._editIsDeleted = False

            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872140), False) Then
                ReIndex = False
                Exit Function
            End If

            ' create new instances of NewDataHolder and DataIndex
            _idxMem._NewDataHolder = New _idxMemSet
            _idxMem._NewDataIndex = New _idxMemSet

            ' Take out rows that are empty Nothings and copy those items into the New DataHolder
            For i As Integer = 0 To _idxMem.DataHolder.Count - 1
                If Not _idxMem.DataHolder.Item(i) Is Nothing Then

                    _idxMem._NewDataHolder.Add(_idxMem.DataHolder.Item(i))
                    ' This expects _DataIndex to be at least as long as DataHolder. A shorter list
                    ' throws here, and the method returns False with both lists unchanged.
                    _idxMem._NewDataIndex.Add(_idxMem._DataIndex.Item(i))

                End If
            Next

            ' Then refresh the DataHolder
            _idxMem.DataHolder = _idxMem._NewDataHolder
            _idxMem._DataIndex = _idxMem._NewDataIndex

            ' Synchronize the Rowcount with the _idxMem property
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count


        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            ReIndex = False
        End Try
    End Function

    Public Function SaveIndexedData() As Boolean
        ' SaveIndexdData saves the current data that the Index points to
        ' Data is saved relative to the position of the index specified by "Index" as a property of the IdxMem class
        ' the purpose is to capture the position of where data is being read before an indexing operation is 
        ' performed.
        Dim i As Integer
        Try
            SaveIndexedData = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872146), False) Then
                SaveIndexedData = False
                Exit Function
            End If

            ' Will capture a copy of the DataHolder that is currently being pointed to 
            ' and will restore that data using RestoreIndexedData
            _savedIndex = _idxMem.Index
            ' The cell values are gathered into a new list, apart from the row held in DataHolder.
            _savedRows = New _idxMemSet
            For i = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                _savedRows.Add(_idxMem._DataRow(i))
            Next


        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            SaveIndexedData = False
        End Try
    End Function

    Public Function RestoreIndexedData() As Boolean
        ' Restores the data saved by using the SaveIndexedData method
        ' SaveIndexdData saves the current data that the Index points to
        ' Data is saved relative to the position of the index specified by "Index" as a property of the IdxMem class
        ' the purpose is to restore the position of where data was being read before an indexing operation is 
        ' performed              
        Dim i As Integer
        Dim Temp As Integer

        Try
            RestoreIndexedData = True
            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872176), False) Then
                RestoreIndexedData = False
                Exit Function
            End If

            ' _savedRows contains a copy of the row data contained in the
            ' DataHolder
            If _savedRows Is Nothing Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771872237))
            End If

            ' The caller's current position is kept so it can be put back once the saved values
            ' are written.
            Temp = _idxMem.Index

            ' Sets the current index to previously saved index 
            _idxMem.Index = _savedIndex

            For i = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                _idxMem._DataRow(i) = _savedRows(i)

            Next

            ' Clear the reserve copy of data
            _savedRows = Nothing

            ' Set the index back to the original position
            _idxMem.Index = Temp

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            RestoreIndexedData = False
        End Try
    End Function

    Public Function CopyAndAdd() As Boolean
        ' Adds a blank row at the end of the data holder, copies any currently indexed data
        ' to the blank row which is later added to the dataholder
        Dim i As Integer
        Try
            CopyAndAdd = True

            If Not _idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771872057), False) Then
                CopyAndAdd = False
                Exit Function
            End If

            ' An Index of -1 means there is no current row to copy.
            If _idxMem.Index = -1 Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771872090))
            End If

            ' add a blank row into the DataHolder
            _idxMem._NewDataRow = New _idxMemSet
            For i = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                ' The current row is read before the add, because afterwards Index moves to the
                ' new last row.
                _idxMem._NewDataRow.Add(_idxMem._DataRow(i))
            Next
            _idxMem.DataHolder.Add(_idxMem._NewDataRow)
            _idxMem._DataIndex.Add(Nothing)
            _idxMem._NumberOfRows = _idxMem.DataHolder.Count
            _idxMem.Index = _idxMem.DataHolder.Count - 1

            _idxMem.ListView._isStale = False
            _idxMem.Lookup._needsSort = True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            CopyAndAdd = False
        End Try
    End Function
    ''' <summary>
    ''' Copies all datafields with the same identical name on idxMem that are pointed to on the FromTable
    ''' Note: FromTable current Index must be set prior to calling this method.
    ''' </summary>
    ''' <param name="FromTable">An instance of an idxMem table acting as the source table</param>
    ''' <returns>True or False indicating if the copying operation was successful</returns>
    Public Function CopyFieldsSameName(ByVal FromTable As IdxMem) As Boolean
        Dim ColumnNameFromTo As String
        Try
            CopyFieldsSameName = True

            If FromTable Is Nothing Then
                Throw New ApplicationException(ResourceStrings.GetString(771871949))
            End If

            If FromTable.Index = -1 Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771871766))
            End If

            If _idxMem.Index = -1 Then
                Throw New System.ApplicationException(ResourceStrings.GetString(771873664))
            End If

            For Col As Integer = 0 To _idxMem.Setup.CurrentTable._values.Count - 1
                ColumnNameFromTo = _idxMem.Setup.CurrentTable._values.Item(Col)
                For ColFrom As Integer = 0 To FromTable.Setup.CurrentTable._values.Count - 1
                    ' Names are matched without regard to case. If several source columns match,
                    ' the last one wins, and target columns with no match keep their values.
                    If ColumnNameFromTo.ToUpper = FromTable.Setup.CurrentTable._values(ColFrom).ToString.ToUpper Then
                        ' This reads the source table's current row and writes into this table's
                        ' current row.
                        _idxMem(Col) = FromTable(ColFrom)

                    End If
                Next
            Next

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            CopyFieldsSameName = False
        End Try
    End Function


    Friend Sub SetIsWritten(ByVal Value As Boolean)
        _isWritten = Value
    End Sub

    ''' <summary>
    ''' True when update key fields are set.
    ''' </summary>
    Friend Function IsKeyExists() As Boolean
        Return _idxMem.Update.UpdateKeys.Count > 0
    End Function

    ''' <summary>
    ''' Writes the current row to DB.TableName with one parameterised UPDATE whose WHERE holds the
    ''' update key fields. By key, the rows held in memory with the same key values take the row
    ''' too and the first of them is returned; AtIndex returns Index. -1 when the database
    ''' changed no row.
    ''' </summary>
    Friend Function UpdateRecord(ByVal AtIndex As Boolean) As Integer
        Dim format As IdxMem.dbFormat = _idxMem.DB.DBFormat
        Dim isMySql As Boolean = format = IdxMem.dbFormat.MYSQL
        If Not isMySql And format <> IdxMem.dbFormat.JET And format <> IdxMem.dbFormat.MDB Then
            Throw New ApplicationException(ResourceStrings.GetString(771881192))
        End If
        If Not _idxMem.DataLink.Connect(True) Then Throw New ApplicationException(_idxMem.Debug.Exception.Message)

        Dim fields As _idxMemSet = _idxMem.Setup.CurrentTable._values
        Dim keys As New List(Of Integer), order As New List(Of Integer)
        For field As Integer = 0 To fields.Count - 1
            If _idxMem.Update.UpdateKeys.Contains(field.ToString) Then keys.Add(field) Else order.Add(field)
        Next
        Dim setCount As Integer = order.Count
        order.AddRange(keys)
        Dim quoteOpen As String = If(isMySql, "`", "["), quoteClose As String = If(isMySql, "`", "]")
        Dim parts(order.Count - 1) As String
        For n As Integer = 0 To order.Count - 1
            parts(n) = quoteOpen & CStr(fields(order(n))) & quoteClose & " = " & If(isMySql, "@v" & n, "?")
        Next
        Dim sql As String = "UPDATE " & quoteOpen & _idxMem.DB.TableName & quoteClose & " SET " & _
            String.Join(", ", parts, 0, setCount) & " WHERE " & String.Join(" AND ", parts, setCount, keys.Count)

        Dim changed As Integer
        If isMySql Then
            Dim command As New MySql.Data.MySqlClient.MySqlCommand(sql, _idxMem.DataLink._mySqlConnection)
            For n As Integer = 0 To order.Count - 1
                command.Parameters.AddWithValue("@v" & n, _idxMem(order(n)))
            Next
            command.Connection.Open()
            Try
                changed = command.ExecuteNonQuery()
            Finally
                command.Connection.Close()
            End Try
        Else
            Dim command As New OleDb.OleDbCommand(sql, _idxMem.DataLink._oleDbConnection)
            For n As Integer = 0 To order.Count - 1
                command.Parameters.AddWithValue("?", _idxMem(order(n)))
            Next
            _idxMem.DataLink._oleDbConnection.Open()
            Try
                changed = command.ExecuteNonQuery()
            Finally
                _idxMem.DataLink._oleDbConnection.Close()
            End Try
        End If
        If changed = 0 Then Return -1
        If AtIndex Then Return _idxMem.Index

        Dim current As _idxMemSet = _idxMem._DataRow
        Dim first As Integer = -1
        For r As Integer = 0 To _idxMem.DataHolder.Count - 1
            Dim row As _idxMemSet = CType(_idxMem.DataHolder(r), _idxMemSet)
            If row Is Nothing Then Continue For
            Dim same As Boolean = True
            For Each key As Integer In keys
                If CStr(row(key)) <> CStr(current(key)) Then same = False
            Next
            If same Then
                For field As Integer = 0 To fields.Count - 1
                    row(field) = current(field)
                Next
                If first = -1 Then first = r
            End If
        Next
        Return first
    End Function

    Public Sub Clear()
        ' Removes all rows in the DataHolder
        Try
            _idxMem.DataHolder = New _idxMemSet
            _idxMem._DataIndex = New _idxMemSet
            _idxMem._NumberOfRows = 0
            ' The list view is cleared only when one is attached.
            If Not _idxMem.ListView.MyListview Is Nothing Then
                _idxMem.ListView.ClearListView()
            End If
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub
End Class
