''' <summary>
''' Holds the chosen sort fields with their type codes and key widths, builds the padded sort and
''' group keys, and reorders the table's records to match. Call order is Initialize, then Add for
''' each field, then optionally SetLookup, then Sort.
''' </summary>
Public Class _idxMemSort

    Friend SortFields As _idxMemSet
    Friend SortTypes As _idxMemSet
    Friend SortWidths As _idxMemSet
    Friend CurrentValueClass As IdxMem.ValueClass

    Protected _CaseSensitive As Boolean = False
    Private SortByPassed As Boolean = False
    Friend KeepIndexKeys As Boolean = True
    Private Init As Boolean = False
    Friend SortKeys As _idxMemSet
    Friend GroupKeys As _idxMemSet
    Friend m_FindAll As Boolean = False
    Friend m_LookupCount As Integer = 0

    Private DataSizePassed As Integer = 20
    Private ParentTable As IdxMem

    Friend Sub New(ByVal Parent As IdxMem)
        ParentTable = Parent
        Init = False
    End Sub

#Region "** PROPERTIES, METHODS"

    Public Function Initialize() As Boolean

        Try
            ' Initialize is the only place that sets Init to True, and Add throws unless Init is
            ' True, so fields can only be added after this call.
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881844), False) = False Then Return False

            SortFields = New _idxMemSet()
            SortWidths = New _idxMemSet()
            SortTypes = New _idxMemSet()
            ParentTable.Lookup._lookupFields = Nothing
            GroupKeys = Nothing
            SortByPassed = False
            ' Index keys are dropped after a sort unless SetLookup turns this back on.
            KeepIndexKeys = False
            Init = True
            Return True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try

    End Function

    Public Property CaseSensitive() As Boolean
        Get
            Try
                Return _CaseSensitive
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                _CaseSensitive = value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Function Sort() As Boolean

        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881625), False) = False Then Return False

            ParentTable.Data.CloseForRead = False
            If BuildSortIndex() = False Then Return False
            ' Further Add calls now throw until Initialize is called again.
            Init = False
            Return True

        Catch ex As Exception
            If ParentTable.Debug.DebugMode = False Then
                ParentTable.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Add a sort field to the class
    ''' </summary>
    ''' <param name="FieldEnum">Field enumerator</param>
    Public Function Add(ByVal FieldEnum As Integer) As Boolean

        Dim RetVal As Boolean = True
        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881632), False) = False Then Return False

            ' DataSizePassed is left at 0 by every Add, so a call with no explicit width gets the
            ' default of 20.
            If DataSizePassed = 0 Then
                DataSizePassed = 20
            End If
            If Init = False Then Throw New ApplicationException(ResourceStrings.GetString(771881674))
            ' Only the upper bound of the field number is checked here.
            If FieldEnum > ParentTable.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771881508) & FieldEnum.ToString & IndexFlags._defaultTitle)

            Dim SortType As Integer = ParentTable.Setup.Schema._columnTypes(FieldEnum)
            ' A type set with SetFieldType (anything but -1) replaces the general type. This value is
            ' the type code later read by BuildSortIndex.
            If ParentTable.Setup.Schema._columnDataTypes(FieldEnum) <> -1 Then SortType = ParentTable.Setup.Schema._columnDataTypes(FieldEnum)
            SortTypes.Add(SortType)
            SortFields.Add(FieldEnum)
            ' Floating point codes always get a 30 character key width, whatever width was passed.
            Select Case SortType
                Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_, IdxMem.DataType.Single_
                    DataSizePassed = 30
            End Select
            SortWidths.Add(DataSizePassed)
            ' Resetting to 0 stops one call's width from carrying into the next call.
            DataSizePassed = 0
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            RetVal = False
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Add sort fields to the class one item size within the definition
    ''' </summary>
    ''' <param name="FieldEnum">Field enumerator</param>
    ''' <param name="DataSizeForSort">Size of field in class</param>
    Public Function Add(ByVal FieldEnum As Integer, ByVal DataSizeForSort As Integer) As Boolean

        Try

            'Set the field size 
            If DataSizeForSort = 0 Then
                DataSizePassed = 20
            Else
                DataSizePassed = DataSizeForSort
            End If
            'Add the sort field
            Return Add(FieldEnum)

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Carry out a string sort on the data
    ''' </summary>
    ''' <returns>Boolean</returns>
    Friend Function BuildSortIndex() As Boolean

        Try
            If Not ParentTable.ListView Is Nothing Then
                If Not ParentTable.ListView.MyListview Is Nothing Then ParentTable.ListView.ResetSearchPosition = True
            End If

            ' Receives the records in sorted order and replaces ParentTable.DataHolder once the pass
            ' completes.
            Dim NewOrderedSet = New _idxMemSet
            'Keep a record of the current index
            '------------------------------------
            Dim CurrentIndex As Integer = ParentTable.Index

            SortKeys = New _idxMemSet
            GroupKeys = New _idxMemSet
            '------------------------------------
            Try
                'Scan all integers in the set list - get the data from the data set and store in the string lists
                '------------------------------------------------------------------------------------------------
                For Tablecount As Integer = 0 To ParentTable.DataHolder.Count - 1
                    ParentTable.Index = Tablecount
                    Dim SortString As String = String.Empty
                    For loopCount As Integer = 0 To SortFields.Count - 1
                        SortString &= SortKeyPart(ParentTable(CInt(SortFields(loopCount))), CInt(SortTypes(loopCount)), CInt(SortWidths(loopCount)))
                    Next
                    'Convert everything to uppper case if not case sensitive
                    If Not CaseSensitive Then SortString = SortString.ToUpper

                    'Add the sort string to the lookup set
                    'Used for converting an index to the string index
                    '------------------------------------------------------------------
                    GroupKeys.Add(SortString)

                    'Add the index to the sort string
                    '-------------------------------------------
                    SortString &= Tablecount.ToString(ResourceStrings.GetString(771867947))

                    'All got the items do the sort
                    SortKeys.Add(SortString)
                Next

                GroupKeys.Sort()

                SortKeys.Sort()

                ' The record number sits after all the field columns. For example, two fields of
                ' width 20 give DataStart 40, so the number is read from characters 40 to 46. A
                ' field narrower than 20 still takes 20 characters of the key.
                For loopCount As Integer = 0 To SortKeys.Count - 1
                    Dim DataStart As Integer = 0
                    'Get the data from sorted string set - Loop through se get the sort fields
                    '-------------------------------------------------------------------------------------------------------
                    For loops As Integer = 0 To SortWidths.Count - 1
                        DataStart += Math.Max(20, CInt(SortWidths(loops)))
                    Next
                    Dim IndexValue As Integer = CInt(Val(SortKeys(loopCount).ToString.Substring(DataStart, 7)))
                    If IndexValue >= 0 Then
                        ParentTable.Index = IndexValue
                        'Copy from the current dataset to the ordered dataset
                        '-------------------------------------------------------------------------------------------------------
                        NewOrderedSet.Add(ParentTable._DataRow)

                        'Update bindings if available
                        If Not ParentTable.ListView Is Nothing Then
                            If Not ParentTable.ListView._rowIndexMap Is Nothing Then

                                ' Bindings are written by position, only while the new set is no
                                ' longer than the bindings list.
                                If NewOrderedSet.Count <= ParentTable.ListView._rowIndexMap.Count Then

                                    ParentTable.ListView._rowIndexMap(NewOrderedSet.Count - 1) = IndexValue

                                End If

                            End If
                        End If

                        'Update the index to the sort string
                        '--------------------------------------------------------------------------------
                        If KeepIndexKeys Then
                            ' The trailing number now gives the record's position in the new order
                            ' rather than its old position.
                            SortKeys(loopCount) = SortKeys(loopCount).ToString.Substring(0, DataStart) & (NewOrderedSet.Count - 1).ToString(ResourceStrings.GetString(771867947))
                        End If
                    End If

                Next

                'Copy the newly ordered HashSet class back to the source
                '---------------------------------------------------------------
                ParentTable.DataHolder = NewOrderedSet

                If Not KeepIndexKeys Then
                    SortKeys = Nothing
                    GroupKeys = Nothing
                Else
                    'Set up the lookup for FieldEnum field as index
                    If Not ParentTable.Lookup._lookupFields Is Nothing Then
                        ' When the lookup fields differ in count from the sort fields, the keys
                        ' are rebuilt from the lookup fields over the already reordered records.
                        If SortFields.Count <> ParentTable.Lookup._lookupFields.Count Then

                            SortKeys = New _idxMemSet
                            GroupKeys = New _idxMemSet

                            For TabCount As Integer = 0 To ParentTable.DataHolder.Count - 1
                                ParentTable.Index = TabCount
                                Dim S As String = String.Empty
                                For LoopCount As Integer = 0 To ParentTable.Lookup._lookupFields.Count - 1
                                    Dim Data As String = ParentTable(CInt(ParentTable.Lookup._lookupFields(LoopCount)))

                                    'Perform the padding out of the sort string
                                    Dim FieldWidth As Integer = CInt(SortWidths(LoopCount))
                                    Select Case FieldWidth
                                        Case Is <= 20
                                            If Data.Length < 20 Then
                                                S &= Data & ResourceStrings.GetString(771867913).Substring(0, 20 - Data.Length)
                                            Else
                                                S &= Data.Substring(0, 20)
                                            End If
                                        Case Else
                                            If Data.Length > FieldWidth Then Data = Data.Substring(0, FieldWidth)
                                            S &= Data
                                            For padIndex As Integer = 0 To FieldWidth - Data.Length - 1
                                                S &= ResourceStrings.GetString(771874786)
                                            Next
                                    End Select
                                Next

                                If Not CaseSensitive Then S = S.ToUpper

                                GroupKeys.Add(S)

                                S &= TabCount.ToString(ResourceStrings.GetString(771867947))

                                SortKeys.Add(S)

                            Next
                        End If
                    End If
                    '-------------------------------------------
                    'For each duplicate - give a sequence number by duplicate record in job
                    Dim Seq As Integer = 0
                    Dim PreviousValue As String = CStr(0)
                    ' Equal group keys that sit next to each other get a running number, and a new
                    ' value restarts it at 0. For example, A, A, B gives A0, A1 and B0, each
                    ' number padded to the record number format.
                    For keyIndex As Integer = 0 To GroupKeys.Count - 1
                        If GroupKeys(keyIndex).ToString = PreviousValue Then
                            Seq += 1
                        Else
                            PreviousValue = GroupKeys(keyIndex).ToString
                            Seq = 0
                        End If
                        GroupKeys(keyIndex) = GroupKeys(keyIndex).ToString & Seq.ToString(ResourceStrings.GetString(771867947))
                    Next

                End If
                '-------------------------------------------
                ParentTable.Index = CurrentIndex
                SortByPassed = True

            Catch ex As Exception
                If ParentTable.Debug.DebugMode = False Then
                    ParentTable.Debug.Exception = ex
                    Throw New ApplicationException(ex.Message)
                Else
                    ErrorLogger.ShowException(ex, String.Empty)
                    Return False
                End If
            End Try
            ' This is reached only when the inner block finishes, because its handler returns or
            ' throws.
            ParentTable.Lookup._needsSort = False
        Catch ex As Exception
            If ParentTable.Debug.DebugMode = False Then
                ParentTable.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
                Return False
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' One field's part of a sort or lookup key: a typed value is formatted so that its text
    ''' sorts by value, then the part is padded or cut to the field's width.
    ''' </summary>
    Friend Function SortKeyPart(ByVal sortstringToAdd As String, ByVal SortType As Integer, ByVal FieldWidth As Integer) As String
        Dim SortString As String = String.Empty

        'Pad the string if it is a numeric field
        '------------------------------------------------------------------------------------
        If SortType > 0 Then
            Dim DoubleOut As Double = 0.0
            Select Case SortType
                Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_, IdxMem.DataType.Single_
                    If Double.TryParse(sortstringToAdd, DoubleOut) Then
                        sortstringToAdd = DoubleOut.ToString(ResourceStrings.GetString(771868092))
                    Else
                        sortstringToAdd = ResourceStrings.GetString(771867525)
                    End If
                    CurrentValueClass = IdxMem.ValueClass.Decimal_
                Case IdxMem.DataType.Numeric, IdxMem.DataType.SmallInt, IdxMem.DataType.Tiny
                    If Double.TryParse(sortstringToAdd, DoubleOut) Then
                        sortstringToAdd = DoubleOut.ToString(ResourceStrings.GetString(771868123))
                    Else
                        sortstringToAdd = ResourceStrings.GetString(771867525)
                    End If
                    CurrentValueClass = IdxMem.ValueClass.Numeric
                Case IdxMem.DataType.DateTime, IdxMem.DataType.DateOnly, IdxMem.DataType.TimeOnly
                    Dim dateout As DateTime
                    If DateTime.TryParse(sortstringToAdd, dateout) Then
                        ' Dates are formatted to a fixed pattern so that comparing
                        ' the text follows date order. Values that cannot be
                        ' parsed become empty.
                        sortstringToAdd = Format(CDate(sortstringToAdd), ResourceStrings.GetString(771868158))
                    Else
                        sortstringToAdd = String.Empty
                    End If
                    CurrentValueClass = IdxMem.ValueClass.Datetime
                Case Else
                    CurrentValueClass = IdxMem.ValueClass.String
            End Select
        End If

        'Length is determined by the width of the sort field
        '-------------------------------------------------
        Select Case FieldWidth
            ' A narrow field always contributes exactly 20 characters, padded or
            ' cut. This keeps later fields at fixed positions within the key.
            Case Is <= 20
                'Cut down or pad data to the correct length in length if less thn 20
                '--------------------------------------------------------------------------------
                If sortstringToAdd.Length < 20 Then
                    SortString &= sortstringToAdd & ResourceStrings.GetString(771867913).Substring(0, 20 - sortstringToAdd.Length)
                Else
                    SortString &= sortstringToAdd.Substring(0, 20)
                End If
            Case Else
                'Pad out the string
                If sortstringToAdd.Length > FieldWidth Then sortstringToAdd = sortstringToAdd.Substring(0, FieldWidth)
                SortString = sortstringToAdd
                For counter As Integer = 0 To FieldWidth - sortstringToAdd.Length - 1
                    SortString &= ResourceStrings.GetString(771874786)
                Next

        End Select
        Return SortString
    End Function

    ''' <summary>
    ''' Looks up the key made from the same-named fields of MainTable's current row.
    ''' </summary>
    Friend Function LookupExe(ByVal MainTable As IdxMem) As Boolean
        Dim values As New _idxMemSet
        If ParentTable.Lookup._lookupFields IsNot Nothing Then
            For Each field As Object In ParentTable.Lookup._lookupFields
                values.Add(MainTable.Setup.GetLookupValue(CStr(ParentTable.Setup.CurrentTable._values(CInt(field)))))
            Next
        End If
        Return LookupKey(values)
    End Function

    ''' <summary>
    ''' Looks up LookupString as the value of the first lookup field.
    ''' </summary>
    Friend Function LookupExe(ByVal LookupString As String) As Boolean
        Dim values As New _idxMemSet
        values.Add(LookupString)
        Return LookupKey(values)
    End Function

    ''' <summary>
    ''' Builds the key as BuildSortIndex does and moves Index to the first row whose group key
    ''' starts with it. A multi-key lookup takes the m_LookupCount-th such row and counts on, so
    ''' its calls step through the duplicates until False.
    ''' </summary>
    Private Function LookupKey(ByVal values As _idxMemSet) As Boolean
        If ParentTable.Lookup._lookupFields Is Nothing Or GroupKeys Is Nothing Then Throw New ApplicationException(ResourceStrings.GetString(771881395))
        If ParentTable.Lookup._needsSort Then Throw New ApplicationException(ResourceStrings.GetString(771881625))
        Dim key As String = String.Empty
        For i As Integer = 0 To values.Count - 1
            key &= SortKeyPart(CStr(values(i)), CInt(ParentTable.Lookup._lookupTypes(i)), CInt(SortWidths(i)))
        Next
        If Not CaseSensitive Then key = key.ToUpper
        Dim position As Integer = GroupKeys.BinarySearch(key)
        If position < 0 Then position = Not position
        If m_FindAll Then position += m_LookupCount
        If position >= GroupKeys.Count OrElse Not GroupKeys(position).ToString.StartsWith(key, StringComparison.Ordinal) Then Return False
        If m_FindAll Then m_LookupCount += 1
        ParentTable.Index = position
        Return True
    End Function

    Public Function SetLookup() As Boolean

        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881583), False) = False Then Return False

            ' SetLookup has to run before Sort. Once a sort has completed, this always throws.
            If SortByPassed Then Throw New ApplicationException(ResourceStrings.GetString(771881587))
            KeepIndexKeys = True
            'Set up the lookup for FieldEnum field as index
            If ParentTable.Lookup._lookupFields Is Nothing And ParentTable.Sort.SortFields Is Nothing Then Throw New ApplicationException(ResourceStrings.GetString(771881395))
            ParentTable.Lookup._lookupFields = New _idxMemSet
            ParentTable.Lookup._lookupTypes = New _idxMemSet
            For keyIndex As Integer = 0 To ParentTable.Sort.SortFields.Count - 1
                ParentTable.Lookup._lookupFields.Add(ParentTable.Sort.SortFields(keyIndex))
                ' Each lookup field keeps the type code that Add recorded for it.
                ParentTable.Lookup._lookupTypes.Add(CInt(ParentTable.Sort.SortTypes(keyIndex)))
            Next
            Return True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

#End Region

End Class
