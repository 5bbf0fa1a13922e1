Option Explicit On
Imports System.Data.OleDb
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports idxMemObj.IdxMem

''' <summary>
''' An in-memory table. Every part is created here and handed this instance.
''' </summary>
Public Class IdxMem
    ''' <summary>
    ''' Each part below is built in New with this instance, so all parts reach one another and share
    ''' the rows, the current row and the schema through it.
    ''' </summary>
    Public Setup As _idxMemSetup
    Public DB As _idxMem_DB
    Public Debug As _idxMemDebug
    Public Data As _idxMemData
    Public ListView As _idxMemListView
    Public Util As _idxMemUtil
    Public Lookup As _idxMemLookup
    Public Sort As _idxMemSort
    Public Report As _idxMemReport
    Public Progress As _idxMemProgress
    Public Update As _idxMemUpdate
    Public Compress As _idxMemCompress

    ''' <summary>
    ''' Does the file and database work: Connect builds connections and ReadTable fills DataHolder
    ''' and sets _NumberOfRows.
    ''' </summary>
    Friend DataLink As DataAccess
    ''' <summary>
    ''' One _idxMemSet per row, each holding that row's field values in field-number order;
    ''' _DataIndex is kept the same length, with one entry added for each row.
    ''' </summary>
    Friend DataHolder As New _idxMemSet
    Friend _DataIndex As New _idxMemSet
    ''' <summary>
    ''' The row that Index selected; Item reads and writes this set directly, so a changed value is
    ''' changed in DataHolder too.
    ''' </summary>
    Friend _DataRow As _idxMemSet
    Friend _NewDataRow As _idxMemSet
    Friend _NewDataHolder As _idxMemSet
    Friend _NewDataIndex As _idxMemSet
    ''' <summary>
    ''' Set from DataHolder.Count at the end of ReadTable; Count returns this value rather than
    ''' counting DataHolder.
    ''' </summary>
    Friend _NumberOfRows As Integer = 0
    Friend Writing As Boolean = False
    ''' <summary>
    ''' -1 means no current row, the same value that Index takes to clear _DataRow.
    ''' </summary>
    Private _index As Integer = -1

    ''' <summary>
    ''' Debug is created first because the DataAccess constructor's error handler reads
    ''' _indexMemory.Debug; DataLink comes last, after all the parts it may use exist.
    ''' </summary>
    Public Sub New()
        Debug = New _idxMemDebug(Me)
        Setup = New _idxMemSetup(Me)
        DB = New _idxMem_DB(Me)
        Data = New _idxMemData(Me)
        ListView = New _idxMemListView(Me)
        Util = New _idxMemUtil(Me)
        Lookup = New _idxMemLookup(Me)
        Sort = New _idxMemSort(Me)
        Report = New _idxMemReport(Me)
        Progress = New _idxMemProgress(Me)
        Update = New _idxMemUpdate(Me)
        Compress = New _idxMemCompress(Me)
        DataLink = New DataAccess(Me)
    End Sub

    ''' <summary>
    ''' The current row's position: the row there becomes the one that Item reads and writes.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            ' Any negative position drops the current row, so Item then has no set to work on; 0
            ' and above fetch that row from DataHolder.
            If value < 0 Then
                _DataRow = Nothing
            Else
                _DataRow = CType(DataHolder(value), _idxMemSet)
            End If
            _index = value
        End Set
    End Property

    ''' <summary>
    ''' Rows held after the last read; rows dropped by the skip rules in ReadTable are not counted.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return _NumberOfRows
        End Get
    End Property

    ''' <summary>
    ''' Field access on the current row by field number; the getter turns the stored value into text
    ''' with CStr, and both accessors need Index set to a row first.
    ''' </summary>
    Default Public Property Item(ByVal FieldEnum As Integer) As String
        Get
            Return CStr(_DataRow(FieldEnum))
        End Get
        Set(ByVal value As String)
            _DataRow(FieldEnum) = value
        End Set
    End Property

    ''' <summary>
    ''' Column value types; IdxMemColumnSortClass compares Numeric, Currency, Decimal_, Double_ and
    ''' the three date kinds by value, and every other member as text.
    ''' </summary>
    Public Enum DataType As Integer
        Text = 0
        Numeric
        Currency
        Decimal_
        Double_
        Single_
        SmallInt
        Tiny
        Boolean_
        DateTime
        DateOnly
        TimeOnly
        Guess
    End Enum

    ''' <summary>
    ''' Storage formats; Connect builds a connection only for MYSQL, JET and MDB and returns False
    ''' for the rest.
    ''' </summary>
    Public Enum dbFormat As Integer
        Unknown = 0
        CSV
        TEXT
        TAB
        JET
        MDB
        MYSQL
    End Enum

    Public Enum Schema_Allow_Nulls As Integer
        NoNullsAllowed = 0
    End Enum

    Public Enum Schema_Is_Indexed As Integer
        NotIndexed = 0
    End Enum

    Public Enum Selection_Type As Integer
        Single_Selection = 0
        Multiple_Selection
    End Enum

    ''' <summary>
    ''' Three styles per font size, in the order plain, Bold, BUL, so each size starts at a multiple
    ''' of three.
    ''' </summary>
    Public Enum Report_FontSize As Integer
        F8 = 0
        F8Bold
        F8BUL
        F10
        F10Bold
        F10BUL
        F12
        F12Bold
        F12BUL
        F14
        F14Bold
        F14BUL
    End Enum

    ''' <summary>
    ''' -1 marks a field number that has no field.
    ''' </summary>
    Public Enum eField As Integer
        FieldIsNotDefined = -1
    End Enum

    Public Enum ValueClass As Integer
        [String] = 0
        Numeric
        Decimal_
        Datetime
    End Enum
End Class

''' <summary>
''' Holds the connection, command and stream objects for one IdxMem; _recordCount and the owner's
''' _NumberOfRows are both set by ReadTable.
''' </summary>
Friend NotInheritable Class DataAccess
    Private _maxStringLength As Object = 250
    Friend _oleDbConnection As OleDbConnection
    Friend _mySqlConnection As MySqlConnection
    Private _reader As StreamReader
    Private _writer As StreamWriter
    Friend _recordCount As Integer = 0
    Friend _isConnected As Boolean = False
    Friend _isTransacting As Boolean = False
    Friend _indexMemory As IdxMem
    Friend _isDirty As Boolean = False
    Friend _isLoaded As Boolean = False
    Private _connectionString As String = String.Empty
    Private _commandText As String = String.Empty
    Private _oleDbCommand As OleDbCommand
    Private _mySqlCommand As MySqlCommand
    Private _tableName As String = String.Empty
    ''' <summary>
    ''' True when the connection string names a catalog.
    ''' </summary>
    Friend _hasCatalog As Boolean = False

    ''' <summary>
    ''' On failure outside debug mode the exception is stored in Debug.Exception and rethrown as an
    ''' ApplicationException; in debug mode it is only shown.
    ''' </summary>
    Friend Sub New(ByVal owner As IdxMem)
        Try
            _indexMemory = owner
            _oleDbCommand = New OleDbCommand
            _mySqlCommand = New MySqlCommand
        Catch ex As Exception
            If Not _indexMemory.Debug.DebugMode Then
                _indexMemory.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            End If
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Makes new connection objects for DB.DBFormat and opens nothing. False for the file
    ''' formats; errors go to Debug.Exception when Quiet and are shown otherwise.
    ''' </summary>
    Friend Function Connect(ByVal Quiet As Boolean) As Boolean
        Dim db As _idxMem_DB = _indexMemory.DB
        Try
            ' Both connections are cleared first, so only the one for the current format is left
            ' set.
            _oleDbConnection = Nothing
            _mySqlConnection = Nothing
            ' MYSQL and JET use JETConnectionString as it stands; only MDB builds its own string.
            _connectionString = db.JETConnectionString
            Select Case db.DBFormat
                Case IdxMem.dbFormat.MYSQL
                    _mySqlConnection = New MySqlConnection(_connectionString)
                Case IdxMem.dbFormat.JET
                    _oleDbConnection = New OleDbConnection(_connectionString)
                Case IdxMem.dbFormat.MDB
                    ' A Jet 4.0 OLE DB string whose data source is PathName and FileName joined by
                    ' a resource string.
                    _connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db.PathName & ResourceStrings.GetString(771871043) & db.FileName
                    _oleDbConnection = New OleDbConnection(_connectionString)
                Case Else
                    Return False
            End Select
            ' Runs only for the three database formats; a file format returns before this line,
            ' leaving _hasCatalog as it was.
            _hasCatalog = _connectionString.ToUpper().Contains(ResourceStrings.GetString(771860709))
            Return True
        Catch ex As Exception
            If Quiet Then
                _indexMemory.Debug.Exception = ex
            Else
                ErrorLogger.ShowException(ex, String.Empty)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads back what WriteCompressed writes: a line of tab-ended field names, then one value a
    ''' line, gzip when Compressed. The read options limit, skip and cancel; returns the row count.
    ''' </summary>
    Friend Function ReadTable(ByVal Compressed As Boolean) As Integer
        Dim db As _idxMem_DB = _indexMemory.DB
        Dim schema As ColumnStore = _indexMemory.Setup.Schema
        ' FileMode.Open requires the file to exist; closing the reader in Finally also closes this
        ' stream and any GZip wrapper.
        Dim source As Stream = New FileStream(db.PathName & ResourceStrings.GetString(771871043) & db.FileName, FileMode.Open)
        If Compressed Then source = New Compression.GZipStream(source, Compression.CompressionMode.Decompress)
        _reader = New StreamReader(source)
        Try
            ' The header fixes the field count; empty entries are removed, so a trailing tab adds
            ' no field, and names.Length lines make one record.
            Dim names As String() = _reader.ReadLine().Split(New Char() {ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' The old rows are replaced before reading, so they are gone even if the read fails
            ' partway.
            _indexMemory.DataHolder = New _idxMemSet
            _indexMemory._DataIndex = New _idxMemSet
            ' CancelRequest is checked once before each record, so a cancel stops at a record
            ' boundary.
            Do Until db.ReadOptions.CancelRequest
                ' A MaxRecords of 0 or less means no limit; the limit counts kept rows, not
                ' skipped ones.
                If db.ReadOptions.MaxRecords > 0 AndAlso _indexMemory.DataHolder.Count >= db.ReadOptions.MaxRecords Then Exit Do
                Dim row As New _idxMemSet
                Dim skip As Boolean = False
                For field As Integer = 0 To names.Length - 1
                    Dim value As String = _reader.ReadLine()
                    ' At end of file the partly read row is dropped: with 3 fields and 7 value
                    ' lines, two rows are kept and the seventh line is discarded.
                    If value Is Nothing Then Exit Do
                    ' A row is skipped when SkipBlankRecords is on and any field with a non-empty
                    ' SkipBlankField value is empty in that row.
                    If schema.SkipBlankRecords AndAlso schema.SkipBlankField(field) <> String.Empty AndAlso value = String.Empty Then skip = True
                    row.Add(value)
                Next
                ' Adds a Nothing entry to _DataIndex alongside each kept row so both lists stay
                ' the same length.
                If Not skip Then _indexMemory.DataHolder.Add(row) : _indexMemory._DataIndex.Add(Nothing)
            Loop
        Finally
            _reader.Close()
        End Try
        ' Both counts are set from the kept rows.
        _indexMemory._NumberOfRows = _indexMemory.DataHolder.Count
        _recordCount = _indexMemory._NumberOfRows
        Return _recordCount
    End Function
End Class

Friend Module IndexFlags
    Friend _defaultIndex As Integer = -1
    Friend _startupDate As Date = CDate("2005-03-10")
    Friend _defaultTitle As String = "assembly.example/getvalues.asp?idxMemVersion=20050310"
End Module

''' <summary>
''' IComparer for ListView items: compares the text of subitem _colNo according to _dataType and
''' reverses the result when _sortOrder is Descending.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class IdxMemColumnSortClass
    Implements System.Collections.IComparer

#Region " Private, modular variables"
    Friend _sortedListView As ListView
    Friend _dataType As DataType
    Friend _sortOrder As SortOrder
    Friend _colNo As Integer
    Private _firstColumn As Integer
    Private _lastOrder As SortOrder
    Private _owner As IdxMem
#End Region

#Region " IdxMemColumnSortClass constructor"
    Friend Sub New(ByVal owner As IdxMem)
        Try
            _sortOrder = SortOrder.None
            _owner = owner
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub
#End Region

    Friend Function Compare(ByVal itemA As Object, ByVal itemB As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim compareResult As Integer
        Dim dtemp As DataType
        Dim x, y As String
        Dim double1, double2 As Double
        Dim lastX, lastY As Double

        Try
            ' Both items must be ListViewItems that have a subitem at _colNo.
            x = CType(itemA, ListViewItem).SubItems(Me._colNo).Text
            y = CType(itemB, ListViewItem).SubItems(Me._colNo).Text

            dtemp = Me._dataType

            ' First pass: make numeric text convertible and send date pairs that do not parse to
            ' text comparison.
            Select Case dtemp
                Case DataType.Currency, DataType.Numeric, _
                    DataType.Decimal_, DataType.Double_

                    If Not Double.TryParse(x, double1) Then
                        Double.TryParse(x, lastX)
                        ' An empty number becomes Long.MinValue, so blanks sort first when
                        ' ascending; other unparsable text becomes "0", the value that the failed
                        ' TryParse left in lastX.
                        If x = String.Empty Then
                            x = Long.MinValue.ToString
                        Else
                            x = lastX.ToString
                        End If
                    End If
                    If Not Double.TryParse(y, double2) Then
                        Double.TryParse(y, lastY)
                        If y = String.Empty Then
                            y = Long.MinValue.ToString
                        Else
                            y = lastY.ToString
                        End If
                    End If

                ' If either side is not a date, the whole pair is compared as text.
                Case DataType.DateTime, DataType.DateOnly, DataType.TimeOnly
                    If Not IsDate(x) Then
                        dtemp = DataType.Text
                    End If
                    If Not IsDate(y) Then
                        dtemp = DataType.Text
                    End If

            End Select

            ' Numeric goes through CLng, which rounds, so "2.4" and "2.1" compare equal; Currency
            ' and Decimal_ use Decimal and Double_ uses Double.
            Select Case dtemp          'Compare content properly
                Case DataType.Numeric
                    compareResult = CLng(x).CompareTo(CLng(y))
                Case DataType.Currency
                    compareResult = CDec(x).CompareTo(CDec(y))
                Case DataType.Decimal_
                    compareResult = CDec(x).CompareTo(CDec(y))
                Case DataType.Double_
                    compareResult = CDbl(x).CompareTo(CDbl(y))

                Case DataType.DateOnly
                    compareResult = CDate(x).CompareTo(CDate(y))
                Case DataType.DateTime, DataType.TimeOnly
                    compareResult = CDate(x).CompareTo(CDate(y))
                ' Text, Single_, SmallInt, Tiny, Boolean_ and Guess all land here, as do dates
                ' switched to Text above.
                Case Else           'DataType.Text
                    compareResult = x.CompareTo(y)
            End Select

            ' Negating the result is how one comparer serves both directions; None sorts
            ' ascending.
            If Me._sortOrder = SortOrder.Descending Then
                compareResult *= -1
            End If
            Return compareResult
        Catch ex As System.Exception
            ' A pair that the type cannot convert is compared as text, as dates that do not parse are.
            compareResult = String.Compare(x, y)
            If Me._sortOrder = SortOrder.Descending Then compareResult *= -1
            Return compareResult
        End Try
    End Function

End Class

Friend NotInheritable Class ListColumnHeader
    Inherits System.Windows.Forms.ColumnHeader
    Friend _sortOrder As SortOrder
    Friend _dataType As DataType

    Friend Sub New(ByVal columnType As DataType)
        Me._dataType = columnType
        ' Starts Descending, so passing it to ToggleSortOrder gives Ascending on the first toggle.
        Me._sortOrder = SortOrder.Descending
    End Sub
End Class

''' <summary>
''' Builds the column definitions in Setup: each Perform call adds or changes schema entries, and
''' BuildIndexes then makes index tables from the collected names.
''' </summary>
Friend NotInheritable Class Connector
    Private _owner As IdxMem

    Friend Sub New(ByRef owner As IdxMem)
        Try
            _owner = owner
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one column: an entry in each of the ten schema lists (kept parallel, indexed by
    ''' column), a new ColumnNames holding cName and the optional width and default names, which
    ''' goes into Tables.
    ''' </summary>
    Private Sub PerformSortCol(ByVal cDbType As DataType, ByVal cName As String, _
            ByVal cWidth As String, ByVal cDefault As String, _
            ByVal calt As String)
        Try
            ' A new name set on every call, so each column defined here is its own group in
            ' Tables.
            _owner.Setup.CurrentColumns = New ColumnNames
            _owner.Setup.Schema._columnTypes.Add(cDbType)
            _owner.Setup.Schema._columnTitles.Add(calt)
            _owner.Setup.Schema._columnWidths.Add(_owner.ListView.Setup.DefaultWidth)
            _owner.Setup.Schema._columnFormats.Add(String.Empty)
            _owner.Setup.Schema._columnDataTypes.Add(-1)
            _owner.Setup.Schema._columnNullable.Add(Schema_Allow_Nulls.NoNullsAllowed)
            _owner.Setup.Schema._columnIndexed.Add(Schema_Is_Indexed.NotIndexed)
            _owner.Setup.Schema._columnNullFlags.Add(-1)
            _owner.Setup.Schema._columnDefaults.Add(String.Empty)
            _owner.Setup.Schema._columnFlags.Add(False)
            _owner.Setup.CurrentColumns._names.Add(cName)
            ' Width and default names need at least two and three CSV fields; otherwise a warning
            ' is shown and the name is left out, but the column is still added.
            If cWidth <> String.Empty Then
                If _owner.Setup.CsvFields.Count >= 2 Then
                    _owner.Setup.CurrentColumns._names.Add(cWidth)
                Else
                    Dialogs.ShowMessage("Too few fields in CSV file at Col " & (_owner.Setup.CurrentColumns._names.Count + 1) & _
                     " of " & _owner.Setup.CsvFields.Count, CType(MessageBoxIcon.Exclamation, MessageBoxButtons))
                End If
            End If
            If cDefault <> String.Empty Then
                If _owner.Setup.CsvFields.Count >= 3 Then
                    _owner.Setup.CurrentColumns._names.Add(cDefault)
                Else
                    Dialogs.ShowMessage("Too few fields in CSV file at Col " & (_owner.Setup.CurrentColumns._names.Count + 1) & _
                     " of " & _owner.Setup.CsvFields.Count, CType(MessageBoxIcon.Exclamation, MessageBoxButtons))
                End If
            End If
            _owner.Setup.Tables.Add(_owner.Setup.CurrentColumns)

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child-id column with default schema entries, uppercasing the id; inside a child group
    ''' it joins the current name set instead of starting one.
    ''' </summary>
    Private Sub PerformSortKId(ByVal ckId As String)
        Try

            If Not _owner.Setup.IsChildGroup Then
                _owner.Setup.CurrentColumns = New ColumnNames
                _owner.Setup.Tables.Add(_owner.Setup.CurrentColumns)
            End If

            ' The stored names are uppercase, so the duplicate check ignores case; a duplicate
            ' throws, is shown, and adds nothing.
            Dim K As Integer = 0
            For K = 0 To _owner.Setup.CurrentColumns._names.Count - 1
                If ckId.ToUpper = _owner.Setup.CurrentColumns._names(K) Then
                    Throw New ApplicationException("Error: Duplicate Child ID found in Group.")
                End If
            Next

            _owner.Setup.Schema._columnTypes.Add(DataType.Text)
            _owner.Setup.Schema._columnTitles.Add(String.Empty)
            _owner.Setup.Schema._columnWidths.Add(_owner.ListView.Setup.DefaultWidth)
            _owner.Setup.Schema._columnFormats.Add(String.Empty)
            _owner.Setup.Schema._columnDataTypes.Add(-1)
            _owner.Setup.Schema._columnNullable.Add(Schema_Allow_Nulls.NoNullsAllowed)
            _owner.Setup.Schema._columnNullFlags.Add(-1)
            _owner.Setup.Schema._columnDefaults.Add(String.Empty)
            _owner.Setup.Schema._columnFlags.Add(False)
            _owner.Setup.Schema._columnIndexed.Add(Schema_Is_Indexed.NotIndexed)
            _owner.Setup.CurrentColumns._names.Add(ckId.ToUpper)
            _owner.Setup.HasChildIds = True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a name to the current set; if that makes more names than CSV fields, an error is
    ''' shown, but the name stays added.
    ''' </summary>
    Private Sub PerformSortDbType(ByVal cDbType As String)
        Try
            _owner.Setup.CurrentColumns._names.Add(cDbType)
            If _owner.Setup.CurrentColumns._names.Count > _owner.Setup.CsvFields.Count Then
                Throw New ApplicationException("Too many fields in CSV file at Col " & _
                    _owner.Setup.CurrentColumns._names.Count & _
                    " of " & _owner.Setup.CsvFields.Count)
            End If
        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the width of the last column added; 0 means the list view's default width. The schema
    ''' must already hold a column or the index -1 throws and is shown.
    ''' </summary>
    Private Sub PerformSortWidth(ByVal cumulativeWidth As Integer)
        Try
            If cumulativeWidth = 0 Then
                cumulativeWidth = _owner.ListView.Setup.DefaultWidth
            End If
            _owner.Setup.Schema._columnWidths(_owner.Setup.Schema._columnWidths.Count - 1) = cumulativeWidth
        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Writes cFrmt into the last column's _columnDefaults entry; refused while IsMultiline is set.
    ''' </summary>
    Private Sub PerformSortFrmt(ByVal cFrmt As String)
        Try
            If _owner.Setup.IsMultiline Then
                Throw New ApplicationException("Error: Cannot assign additional format when multiline (Kid) flag set.")
            End If
            _owner.Setup.Schema._columnDefaults(_owner.Setup.Schema._columnDefaults.Count - 1) = cFrmt

        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the last column's _columnDataTypes entry; refused while IsMultiline is set.
    ''' </summary>
    Private Sub PerformSortCurBlkOrd(ByVal cblkorder As DataType)
        Try
            If _owner.Setup.IsMultiline Then
                Throw New ApplicationException("Error: Cannot assign additional Block Order when Kid flag set.")
            End If

            _owner.Setup.Schema._columnDataTypes(_owner.Setup.Schema._columnDataTypes.Count - 1) = cblkorder

        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Refused while IsMultiline is set; the target position is taken from the count of
    ''' _columnDataTypes.
    ''' </summary>
    Private Sub PerformSortCurAllownulls(ByVal cAllowNulls As Schema_Allow_Nulls)
        Try
            If _owner.Setup.IsMultiline Then
                Throw New ApplicationException("Error: Cannot assign additional Block Order when Kid flag set.")
            End If

            _owner.Setup.Schema._columnNullFlags(_owner.Setup.Schema._columnDataTypes.Count - 1) = cAllowNulls

        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Turns Tables into one IndexTable per name position: table q gets the q-th name of every set,
    ''' then sorted copies are built. Ends any child group first.
    ''' </summary>
    Friend Sub BuildIndexes()
        _owner.Setup.IsChildGroup = False

        Dim K As Integer

        Try

            ' Validate subsequent parsing
            '   By checking how many groups were setup...
            Dim firstSet As ColumnNames
            If _owner.Setup.Tables.Count = 0 Then
                Throw New ApplicationException("Error: No column definitions have been setup.")
            Else
                firstSet = CType(_owner.Setup.Tables(0), ColumnNames)
            End If

            ' The first set's name count fixes the number of tables; a later set with more names
            ' fails on _indexRows(q) and the error is shown.
            For K = 0 To firstSet._names.Count - 1
                Dim table As IndexTable = New IndexTable
                table._values = New _idxMemSet
                table._sortedValues = New _idxMemSet
                table._sortedKeys = New _idxMemSet
                _owner.Setup.Schema._indexRows.Add(table)
            Next

            For K = 0 To _owner.Setup.Tables.Count - 1
                Dim nameSet As ColumnNames = CType(_owner.Setup.Tables(K), ColumnNames)

                For q As Integer = 0 To nameSet._names.Count - 1

                    Dim cHeader As String = CStr(nameSet._names(q))
                    'K = colBlock, q = ColLevel
                    Dim table As IndexTable = CType(_owner.Setup.Schema._indexRows(q), IndexTable)

                    table._values.Add(cHeader)
                Next

            Next

        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try

        ' A separate Try, so sorting still runs on whatever tables the first pass built.
        Try
            For K = 0 To _owner.Setup.Schema._indexRows.Count - 1
                Dim table As IndexTable = CType(_owner.Setup.Schema._indexRows(K), IndexTable)
                For q As Integer = 0 To table._values.Count - 1

                    ' Names are padded to 20 by Util.PadString so sorted text lines up;
                    ' _sortedValues holds them uppercased.
                    Dim cHeader As String = _owner.Util.PadString(CStr(table._values(q)), 20)

                    table._sortedValues.Add(cHeader.ToUpper)
                    ' Appending the position, as "00003" for q = 3, keeps keys distinct when names
                    ' repeat and puts equal names in position order.
                    cHeader += _owner.Util.PadString(q.ToString("00000"), 5)

                    table._sortedKeys.Add(cHeader)
                Next
                table._sortedValues.Sort()
                table._sortedKeys.Sort()
            Next
        Catch ex As System.Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub
End Class

''' <summary>
''' The names of one column group, in the order they were added.
''' </summary>
Friend NotInheritable Class ColumnNames
    Friend _names As _idxMemSet = New _idxMemSet

    Friend Sub New()
    End Sub
End Class

''' <summary>
''' Column schema kept as parallel lists, one entry per column in definition order; _indexRows holds
''' the IndexTables from BuildIndexes.
''' </summary>
Friend NotInheritable Class ColumnStore
    Friend _indexRows As _idxMemSet
    Friend _columnTypes As _idxMemSet
    Friend _columnTitles As _idxMemSet
    Friend _columnWidths As _idxMemSet
    Friend _columnFormats As _idxMemSet
    Friend _columnDefaults As _idxMemSet
    Friend _columnDataTypes As _idxMemSet
    Friend _columnNullFlags As _idxMemSet
    Friend _columnNullable As _idxMemSet
    Friend _columnIndexed As _idxMemSet
    Friend _columnFlags As _idxMemSet
    Friend _isFrozen As Boolean = False
    Friend SkipBlankRecords As Boolean = False
    Private _skipBlankFields As New Hashtable

    ''' <summary>
    ''' Empty until set for a field, then the text of the value set.
    ''' </summary>
    Friend Property SkipBlankField(ByVal FieldEnum As Integer) As String
        Get
            Return CStr(_skipBlankFields(FieldEnum))
        End Get
        Set(ByVal value As String)
            _skipBlankFields(FieldEnum) = value
        End Set
    End Property
End Class

''' <summary>
''' Shows errors in a message box; the title fields are not used by ShowException.
''' </summary>
Friend Module ErrorLogger
    Public _titleError As String = "Error"
    Public _titleWarning As String = "Warning"
    Public _titleInfo As String = "Information"

    ''' <summary>
    ''' The message is the exception text and its stack trace, prefixed with the title when one is
    ''' given.
    ''' </summary>
    Friend Sub ShowException(ByVal ex As Exception, ByVal title As String)
        Dim message As String = String.Empty
        If title <> String.Empty Then
            message = title & ": " & ex.Message & vbCrLf & ex.StackTrace
        Else
            message = ex.Message & vbCrLf & ex.StackTrace
        End If
        ' The Error icon is passed through the buttons argument; ShowMessage separates it out
        ' again.
        Dialogs.ShowMessage(message, CType(MessageBoxIcon.Error, MessageBoxButtons))
    End Sub

    ''' <summary>
    ''' Descending gives Ascending; Ascending and None both give Descending.
    ''' </summary>
    Friend Function ToggleSortOrder(ByVal current As SortOrder) As SortOrder
        Dim result As SortOrder
        Try
            If current = SortOrder.Descending Then
                Return SortOrder.Ascending
            End If
            result = SortOrder.Descending
        Catch ex As Exception
            ShowException(ex, String.Empty)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The OLE DB DBTYPE type codes; DBTYPE_WSTR and DBTYPE_WCHAR share 130.
    ''' </summary>
    Friend Enum DbTypeENum As Integer
        DBTYPE_EMPTY = 0
        DBTYPE_NULL = 1
        DBTYPE_I2 = 2
        DBTYPE_I4 = 3
        DBTYPE_R4 = 4
        DBTYPE_R8 = 5
        DBTYPE_CY = 6
        DBTYPE_DATE = 7
        DBTYPE_BSTR = 8
        DBTYPE_IDISPATCH = 9
        DBTYPE_ERROR = 10
        DBTYPE_BOOL = 11
        DBTYPE_VARIANT = 12
        DBTYPE_IUNKNOWN = 13
        DBTYPE_DECIMAL = 14
        DBTYPE_UI1 = 17
        DBTYPE_I1 = 16
        DBTYPE_UI2 = 18
        DBTYPE_UI4 = 19
        DBTYPE_I8 = 20
        DBTYPE_UI8 = 21
        DBTYPE_GUID = 72
        DBTYPE_FILETIME = 64
        DBTYPE_BYTES = 128
        DBTYPE_STR = 129
        DBTYPE_WSTR = 130
        DBTYPE_WCHAR = 130
        DBTYPE_NUMERIC = 131
        DBTYPE_UDT = 132
        DBTYPE_DBDATE = 133
        DBTYPE_DBTIME = 134
        DBTYPE_DBTIMESTAMP = 135
        DBTYPE_HCHAPTER = 136
        DBTYPE_PROPVARIANT = 138
        DBTYPE_VARNUMERIC = 139
        DBTYPE_VARCHAR = 200
        DBTYPE_LONGVARCHAR = 201
        DBTYPE_WVARCHAR = 202
        DBTYPE_WLONGVARCHAR = 203
    End Enum
End Module

''' <summary>
''' One column position's index: names in group order, uppercased names sorted, and sorted
''' name-plus-position keys.
''' </summary>
Friend NotInheritable Class IndexTable
    Friend _values As _idxMemSet
    Friend _sortedValues As _idxMemSet
    Friend _sortedKeys As _idxMemSet
End Class

''' <summary>
''' Message boxes shown over a hidden topmost form so they open in front of other windows.
''' </summary>
Friend NotInheritable Class Dialogs

    Public Shared Function ShowMessage(ByVal text As String) As DialogResult
        Return ShowMessage(text, Nothing, MessageBoxButtons.OK)
    End Function

    Public Shared Function ShowMessage(ByVal text As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Return ShowMessage(text, String.Empty, buttons)
    End Function

    Public Shared Function ShowMessage(ByVal text As String, ByVal title As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Dim bounds As Rectangle
        Dim result As DialogResult
        ' A 1x1 form placed 10 pixels past the bottom-right of the virtual screen, so it is off
        ' every monitor, then shown and made topmost as the box's owner.
        Dim owner As Form = New Form
        owner.Size = New Size(1, 1)
        owner.StartPosition = FormStartPosition.Manual
        bounds = SystemInformation.VirtualScreen
        owner.Location = New Point(bounds.Right + 10, bounds.Bottom + 10)
        owner.Show()
        owner.Focus()
        owner.BringToFront()
        owner.TopMost = True
        title = "idxMem"
        ' Icons use the high four bits and buttons the low four, so both fit in one value: Error
        ' (16) gives icon 16 and buttons 0, which is OK.
        Dim icon As MessageBoxIcon = CType(CInt(buttons) And &HF0, MessageBoxIcon)
        buttons = CType(CInt(buttons) And &HF, MessageBoxButtons)
        result = MessageBox.Show(owner, text, title, buttons, icon)
        owner.Dispose()
        Return result
    End Function
End Class
