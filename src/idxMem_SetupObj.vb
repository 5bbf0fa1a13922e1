''' <summary>
''' Holds the setup state of an IdxMem instance while a table's columns are defined and then
''' committed. _idxMemSet is a plain ArrayList and serves as every list here. The column lists in
''' Schema run in parallel: AddDBField appends one entry to each, so one field number addresses the
''' same column in all of them. Calls have a fixed order: AddDBField works only while IsClosed is
''' False, then Close sets IsClosed, builds indexes, makes the first registered database current and
''' checks field names and the connection, and only after that do the per-field accessors and
''' ValidateAccess pass.
''' </summary>
Public Class _idxMemSet
    Inherits System.Collections.ArrayList
End Class
Public Class _idxMemSetup
    ''' <summary>
    ''' Holds _idxMem_DB entries; Close appends Owner.DB here and then makes item 0 the current
    ''' Owner.DB.
    ''' </summary>
    Friend Databases As _idxMemSet
    Friend Connector As Connector
    Friend Owner As IdxMem
    Friend Schema As ColumnStore
    Friend CurrentTable As IndexTable
    Friend CurrentColumns As ColumnNames
    ''' <summary>
    ''' Receives a new ColumnNames each time AddDBField runs while IsNewTable is False.
    ''' </summary>
    Friend Tables As _idxMemSet
    Friend IsModified As Boolean = False
    Friend SelectedIndex As Integer = -1
    Friend IsReadOnly As Boolean = False
    Friend IsLoading As Boolean = False
    Friend _editIndexNeedsDeletion As Integer = -1
    Friend _editIsDeleted As Boolean = False
    Friend _editPendingUpdate As Boolean = False
    Friend CsvFields As New _idxMemSet
    Friend IsChildGroup As Boolean = False
    Friend HasChildIds As Boolean = False
    Friend IsMultiline As Boolean = False
    ''' <summary>
    ''' Creates every list empty, so the Schema column lists start at count zero and grow only
    ''' through AddDBField. An exception here is shown rather than thrown, which leaves any later
    ''' field in this block as Nothing.
    ''' </summary>
    Friend Sub New(ByRef parent As IdxMem)
        Try
            'Define the reference to the "mother"
            Owner = parent
            Databases = New _idxMemSet()
            Connector = New Connector(parent)
            Schema = New ColumnStore()
            ' These ten column lists and _indexRows must exist before AddDBField or Close touches
            ' them, because those members call Add and Item on them without null checks.
            Schema._columnTypes = New _idxMemSet()
            Schema._columnTitles = New _idxMemSet()
            Schema._columnWidths = New _idxMemSet()
            Schema._columnFormats = New _idxMemSet()
            Schema._columnDefaults = New _idxMemSet()
            Schema._columnDataTypes = New _idxMemSet()
            Schema._columnNullFlags = New _idxMemSet()
            Schema._columnNullable = New _idxMemSet()
            Schema._columnIndexed = New _idxMemSet()
            Schema._columnFlags = New _idxMemSet()
            Schema._indexRows = New _idxMemSet
            IsNewTable = False
            Tables = New _idxMemSet()

        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try

    End Sub
    ''' <summary>
    ''' Adds one text column with default settings under a cleaned copy of Value. It requires that
    ''' IsClosed is False, and it rejects a name that matches an existing one in CurrentColumns
    ''' regardless of case. FieldEnum is not read.
    ''' </summary>
    Default Public WriteOnly Property AddDBField(ByVal FieldEnum As Integer) As String
        Set(ByVal Value As String)
            Try
                ' EnsureOpen has already shown its own error when it returns False, so the setter
                ' simply stops.
                If Me.EnsureOpen(ResourceStrings.GetString(771838470)) = False Then Exit Property
                Dim cleanedName As String = Value
                Dim charIndex As Integer
                ' The upper bound is fixed when the loop starts, but each removal shortens the
                ' string, so the inner test stops a read past the new end. After a removal the
                ' index still advances, so the character that moved into this slot is not tested.
                For charIndex = 0 To cleanedName.Length - 2
                    If charIndex < cleanedName.Length - 1 Then
                        ' Drops a marker character whenever the character after it falls within a
                        ' fixed range, given by two resource strings.
                        If cleanedName.Substring(charIndex, 1) = ResourceStrings.GetString(771838487) And cleanedName.Substring(charIndex + 1, 1) >= ResourceStrings.GetString(771867525) And cleanedName.Substring(charIndex + 1, 1) <= ResourceStrings.GetString(771838511) Then
                            cleanedName = cleanedName.Substring(0, charIndex) & cleanedName.Substring(charIndex + 1, cleanedName.Length - charIndex - 1)
                        End If
                    End If
                Next
                Dim int_counter As Integer = 0
                ' A While loop is used because the string length changes as replacements are made,
                ' and the bound is re-evaluated on each pass.
                While int_counter <= cleanedName.Length - 2
                    ' When the two-character pair matches, the first character is removed and the
                    ' counter moves past the one that remains, so a doubled marker collapses to a
                    ' single one that is not looked at again.
                    If cleanedName.Substring(int_counter, 2) = ResourceStrings.GetString(771838503) Then
                        cleanedName = cleanedName.Substring(0, int_counter) & cleanedName.Substring(int_counter + 1, cleanedName.Length - int_counter - 1)
                        int_counter += 1
                    ElseIf cleanedName.Substring(int_counter, 1) = ResourceStrings.GetString(771838487) And cleanedName.Substring(int_counter + 1, 1) <> ResourceStrings.GetString(771838487) Then
                        cleanedName = cleanedName.Substring(0, int_counter) & ResourceStrings.GetString(771873773) & cleanedName.Substring(int_counter + 1, cleanedName.Length - int_counter - 1)
                        int_counter += 1
                    Else
                        int_counter += 1
                    End If
                End While
                ' Unless a table is already being built, each call starts a new ColumnNames list
                ' and registers it in Tables, so the duplicate check below only covers that new
                ' list.
                If Owner.Setup.IsNewTable = False Then
                    Me.CurrentColumns = New ColumnNames
                    Me.Tables.Add(Me.CurrentColumns)
                End If
                Dim int_index As Integer
                For int_index = 0 To CurrentColumns._names.Count - 1

                    If cleanedName.ToUpper = CStr(CurrentColumns._names.Item(int_index)).ToUpper Then
                        Throw New ApplicationException(ResourceStrings.GetString(771838524))
                    End If
                Next
                ' One entry goes onto each of the ten column lists, in step, which keeps them the
                ' same length as CurrentColumns._names. Skipping any of them would shift field
                ' numbers between lists. The type is Text, the data type and null flag are -1, the
                ' width comes from the list view's DefaultWidth, and the column is not nullable
                ' and not indexed.
                Me.Owner.Setup.Schema._columnTypes.Add(IdxMem.DataType.Text)
                Me.Owner.Setup.Schema._columnTitles.Add(String.Empty)
                Me.Owner.Setup.Schema._columnWidths.Add(Me.Owner.ListView.Setup.DefaultWidth)
                Me.Owner.Setup.Schema._columnFormats.Add(String.Empty)
                Me.Owner.Setup.Schema._columnDataTypes.Add(-1)
                Me.Owner.Setup.Schema._columnNullable.Add(IdxMem.Schema_Allow_Nulls.NoNullsAllowed)
                Me.Owner.Setup.Schema._columnNullFlags.Add(-1)
                Me.Owner.Setup.Schema._columnDefaults.Add(String.Empty)
                Me.Owner.Setup.Schema._columnFlags.Add(False)
                Me.Owner.Setup.Schema._columnIndexed.Add(IdxMem.Schema_Is_Indexed.NotIndexed)
                CurrentColumns._names.Add(cleanedName)
                IsModified = True
            Catch exp As Exception
                ' Outside debug mode only the message is rethrown, as an ApplicationException. In
                ' debug mode the error is shown and the field is not added.
                If Owner.Debug.DebugMode = False Then
                    Throw New ApplicationException(exp.Message)
                Else
                    ErrorLogger.ShowException(exp, String.Empty)
                End If
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Despite its name, this property reads and writes _columnDefaults. Both accessors need
    ''' IsClosed to be True and FieldEnum within CurrentTable._values. For example, with 3 values,
    ''' field 3 is rejected. On any error the getter returns an empty string.
    ''' </summary>
    Property SetFieldStringFormat(ByVal FieldEnum As Integer) As String
        Get
            Dim ReturnCode As String = String.Empty
            Try
                If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771838579))
                If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
                ' The bound is taken from CurrentTable._values rather than from the schema list
                ' that is indexed below, so the two must hold the same number of fields.
                If FieldEnum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771871592) & FieldEnum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
                ReturnCode = Me.Schema._columnDefaults.Item(FieldEnum)
            Catch exp As Exception
                ErrorLogger.ShowException(exp, String.Empty)
            End Try
            Return ReturnCode
        End Get
        Set(ByVal Value As String)
            Try
                If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771838579))
                If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
                If FieldEnum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771871592) & FieldEnum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
                Me.Schema._columnDefaults.Item(FieldEnum) = Value
            Catch exp As Exception
                ErrorLogger.ShowException(exp, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Reads _columnNullFlags, which AddDBField sets to -1. Errors are shown through ErrorLogger.
    ''' </summary>
    Private Function GetAllowNulls(ByVal FieldEnum As Integer) As IdxMem.Schema_Allow_Nulls
        Try
            If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771838434))
            If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
            If FieldEnum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771838296) & FieldEnum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
            Return CType(Me.Schema._columnNullFlags.Item(FieldEnum), IdxMem.Schema_Allow_Nulls)
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
    End Function
    ''' <summary>
    ''' Writes into _columnNullFlags, which has the same gating as SetFieldStringFormat.
    ''' </summary>
    Private Sub SetAllowNulls(ByVal FieldEnum As Integer, ByVal value As IdxMem.Schema_Allow_Nulls)
        Try
            If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771838104))
            If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
            If FieldEnum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771838296) & FieldEnum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
            Me.Owner.Setup.Schema._columnNullFlags.Item(FieldEnum) = value
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Reads and writes _columnDataTypes rather than _columnTypes. On an error the getter returns
    ''' the enum's zero value.
    ''' </summary>
    Property SetFieldType(ByVal FieldENum As Integer) As IdxMem.DataType
        Get
            Dim returncode As IdxMem.DataType
            Try
                If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771837967))
                If FieldENum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
                If FieldENum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771838061) & FieldENum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
                returncode = CType(Me.Schema._columnDataTypes.Item(FieldENum), IdxMem.DataType)
            Catch exp As Exception
                ErrorLogger.ShowException(exp, String.Empty)
            End Try
            Return returncode
        End Get
        Set(ByVal value As IdxMem.DataType)
            Try
                If Me.IsClosed = False Then Throw New Exception(ResourceStrings.GetString(771839889))
                If FieldENum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
                If FieldENum > Me.Owner.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771838061) & FieldENum.ToString & ResourceStrings.GetString(771871387) & Me.Owner.Setup.CurrentTable._values.Count)
                Me.Schema._columnDataTypes.Item(FieldENum) = value
            Catch exp As Exception
                ErrorLogger.ShowException(exp, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Commits the setup and returns True unless a step fails while in debug mode. IsClosed is set
    ''' before any other work, so it stays True even when a later step fails, and a second call
    ''' reports that it is already closed.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Close = True
            If Me.IsClosed = True Then Throw New Exception(ResourceStrings.GetString(771839752)) Else Me.IsClosed = True
            Me.Connector.BuildIndexes()
            Try
                ' Owner.DB is appended and then replaced by item 0, so when more than one database
                ' is registered, the first one registered becomes current.
                Me.Databases.Add(Owner.DB)
                Owner.DB = CType(Me.Databases.Item(0), _idxMem_DB)
                ' Item 0 of _indexRows is taken as the current table, so BuildIndexes must have
                ' left at least one entry there or Item throws.
                Me.CurrentTable = CType(Me.Schema._indexRows.Item(0), IndexTable)
                Me.ValidateFieldNames(Owner.DB.TableName)
                ' A table with no format has no connection to check and still closes with
                ' True. For a database table, a failed check makes Close return False, and the
                ' cause is in Owner.Debug.Exception.
                If Me.CheckConnection = False Then Close = (Owner.DB.DBFormat = IdxMem.dbFormat.Unknown) : Exit Try
            Catch exp As Exception
                ' Outside debug mode a failure in these steps is rethrown as an
                ' ApplicationException carrying only the message. In debug mode it is shown and
                ' Close returns False.
                If Owner.Debug.DebugMode = False Then
                    Throw New ApplicationException(exp.Message)
                Else
                    ErrorLogger.ShowException(exp, String.Empty)
                    Close = False
                    Exit Try
                End If
            End Try
        Catch exp As Exception
            If Owner.Debug.DebugMode = False Then
                Throw New ApplicationException(exp.Message)
            Else
                ErrorLogger.ShowException(exp, String.Empty)
                Close = False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Finds the key by binary search, so _sortedValues must be sorted and run in parallel with
    ''' _sortedKeys. The search key is seekkey upper-cased and passed through Owner.Util.PadString
    ''' with 20, matching the stored form. A key that is not found, or an Owner.Index below zero,
    ''' shows an error and returns an empty string.
    ''' </summary>
    Friend Function GetLookupValue(ByVal seekkey As String) As String
        Dim entry As String = String.Empty
        Try
            If Owner.Index < 0 Then Throw New ApplicationException(ResourceStrings.GetString(771839813))
            Dim i As Integer = Me.CurrentTable._sortedValues.BinarySearch(Owner.Util.PadString(seekkey.ToUpper, 20))
            If i >= 0 Then
                entry = CType(CurrentTable._sortedKeys.Item(i), String)
                ' Characters 20 to 24 of the sorted key hold the field number. For example,
                ' "00042" there gives Val 42, which selects cell 42 of _DataRow.
                entry = CType(Owner._DataRow.Item(CType(Val(entry.Substring(20, 5)), Integer)), String)
            Else
                Throw New ApplicationException(ResourceStrings.GetString(771839658) & seekkey & ResourceStrings.GetString(771839684))
            End If
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
        Return entry
    End Function
    ''' <summary>
    ''' Locates the field the same way GetLookupValue does, writes entry into that cell of
    ''' Owner._DataRow, and then sets the current row's _DataIndex entry to
    ''' IndexFlags._defaultIndex.
    ''' </summary>
    Friend Sub SetLookupValue(ByVal seekkey As String, ByVal entry As String)
        Try
            If Owner.Index < 0 Then Throw New ApplicationException(ResourceStrings.GetString(771839739))
            Dim i As Integer = Me.CurrentTable._sortedValues.BinarySearch(Owner.Util.PadString(seekkey.ToUpper, 20))
            If i >= 0 Then
                Dim sortedKey As Object = CurrentTable._sortedKeys.Item(i)
                ' The member is called late-bound on the key by a name taken from a resource
                ' string, with arguments 20 and 5. Val of its result gives the cell number.
                Owner._DataRow.Item(CType(Val(CallByName(sortedKey, ResourceStrings.GetString(771839580), CallType.Get, 20, 5)), Integer)) = entry
                Owner._DataIndex.Item(Owner.Index) = IndexFlags._defaultIndex
            Else
                Throw New ApplicationException(ResourceStrings.GetString(771839658) & seekkey & ResourceStrings.GetString(771839684))
            End If
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Gates which members may run: AddDBField needs it False, and the field accessors and
    ''' ValidateAccess need it True. Only Close sets it.
    ''' </summary>
    Friend IsClosed As Boolean
    Friend IsNewTable As Boolean = False
    ''' <summary>
    ''' CSV, TEXT and TAB formats need no connection and return True straight away. Any other format
    ''' must connect and then open its connection. Any exception is stored in Owner.Debug.Exception
    ''' and gives False rather than being shown.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        Try
            CheckConnection = True
            Select Case Me.Owner.DB.DBFormat
                Case IdxMem.dbFormat.CSV, IdxMem.dbFormat.TEXT, IdxMem.dbFormat.TAB
                Case Else
                    If Me.Owner.DataLink.Connect(True) = False Then
                        Return False
                    Else
                        ' An OLE DB connection is opened and closed again only to prove that it
                        ' works. Otherwise the MySQL connection is used.
                        If Me.Owner.DataLink._oleDbConnection Is Nothing = False Then
                            Me.Owner.DataLink._oleDbConnection.Open()
                            Me.Owner.DataLink._oleDbConnection.Close()
                        Else
                            ' _mySqlConnection is opened here and not closed.
                            Me.Owner.DataLink._mySqlConnection.Open()
                        End If
                    End If
            End Select
        Catch exp As Exception
            Me.Owner.Debug.Exception = exp
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only while IsClosed is False. Otherwise it shows an error naming Member and
    ''' returns False.
    ''' </summary>
    Friend Function EnsureOpen(ByVal Member As String) As Boolean
        Try
            EnsureOpen = True
            If IsClosed = True Then Throw New ApplicationException(ResourceStrings.GetString(771839596) & Member)
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when IsClosed is True and, unless IgnoreReadOnly is set, IsReadOnly is
    ''' False. Each failure is shown, with Member in the message.
    ''' </summary>
    Friend Function ValidateAccess(ByVal Member As String, ByVal IgnoreReadOnly As Boolean) As Boolean
        Try
            ValidateAccess = True
            If IsClosed = False Then Throw New ApplicationException(ResourceStrings.GetString(771880660) & Member)
            If (IgnoreReadOnly = False And IsReadOnly = True) Then Throw New ApplicationException(Member & ResourceStrings.GetString(771839415))
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ValidateAccess, then the engine licence. No licence is held, so Member is reported as
    ''' unlicensed and the result is always False.
    ''' </summary>
    Friend Function CheckEngineLicense(ByVal Member As String, ByVal IgnoreReadOnly As Boolean) As Boolean
        If Not ValidateAccess(Member, IgnoreReadOnly) Then Return False
        ErrorLogger.ShowException(New ApplicationException(Member & ResourceStrings.GetString(771839443)), String.Empty)
        Return False
    End Function
    ''' <summary>
    ''' Registers Owner.DB under TableName. An empty name or a name already in Databases (matched
    ''' regardless of case) only shows a message box, and the add still happens.
    ''' </summary>
    Private Sub AddTable(ByVal TableName As String)
        Dim int_counter As Integer
        Try
            If TableName = String.Empty Then
                Dialogs.ShowMessage(ResourceStrings.GetString(771839331), MsgBoxStyle.Critical)
            End If
            For int_counter = 0 To Me.Databases.Count - 1
                Dim DBTemp As _idxMem_DB = CType(Me.Databases.Item(int_counter), _idxMem_DB)
                If DBTemp.TableName.ToUpper = TableName.ToUpper Then
                    Dialogs.ShowMessage(ResourceStrings.GetString(771839140) & TableName.ToUpper & ResourceStrings.GetString(771839158), MsgBoxStyle.Exclamation)
                End If
            Next
            Me.Databases.Add(Owner.DB)
            Owner.DB.TableName = TableName
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Sets Owner.DB and CurrentTable to each database and its _indexRows entry at the same
    ''' position, then rejects field names in CurrentTable._values that are duplicated regardless of
    ''' case, unless the database's ReadOptions allow duplicates. Owner.DB is cleared first, so with
    ''' no databases it stays Nothing.
    ''' </summary>
    Private Sub ValidateFieldNames(ByVal TableName As String)
        Try
            Dim DBTemp As _idxMem_DB
            Dim fieldName As String
            Dim fieldIndex, otherIndex As Integer
            Dim otherName As String
            Me.Owner.DB = Nothing
            For int_counter As Integer = 0 To Me.Databases.Count - 1
                DBTemp = CType(Databases.Item(int_counter), _idxMem_DB)
                Me.Owner.DB = DBTemp
                Me.CurrentTable = CType(Me.Schema._indexRows.Item(int_counter), IndexTable)
                If Owner.DB.ReadOptions.AllowDuplicateFieldNames = False Then
                    ' Each name is compared only with the names after it, so every pair is checked
                    ' once. For example, "Name" at 0 and "NAME" at 2 throw when fieldIndex is 0.
                    For fieldIndex = 0 To Me.CurrentTable._values.Count - 1
                        fieldName = CType(CurrentTable._values.Item(fieldIndex), String)
                        For otherIndex = fieldIndex + 1 To Me.CurrentTable._values.Count - 1
                            otherName = CType(CurrentTable._values.Item(otherIndex), String)
                            If fieldName.ToUpper = otherName.ToUpper Then
                                Throw New Exception(ResourceStrings.GetString(771839215) & fieldName & ResourceStrings.GetString(771838982))
                            End If
                        Next
                    Next
                End If
                ' The sub returns at the end of the first pass, so only Databases item 0 and
                ' _indexRows item 0 are examined.
                Exit Sub
            Next
        Catch exp As Exception
            ErrorLogger.ShowException(exp, String.Empty)
        End Try
    End Sub
End Class
