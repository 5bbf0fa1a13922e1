''' <summary>
''' Turns a parent IdxMem table into a report, one formatted line per record, each written to item 0
''' of the record at the table's current Index. Open writes an opening-tag record. The Write methods
''' then add records that each hold a font-style prefix, the escaped text and LineSuffix. Close
''' writes a closing-tag record. SetIndex reserves an empty record up front so that an AtIndex
''' method can fill it later. InitTemplate parses a marker-delimited template into parallel
''' per-field sets, and GetString uses them to lay out lookup values in fixed columns; failures go
''' to ErrorLogger and come back as False or an empty string rather than as exceptions.
''' </summary>
Public Class _idxMemReport

    ''' <summary>
    ''' Parent table that receives every report record; its Setup supplies the access checks, lookup
    ''' values and field list, and its Index selects the record that mTable(0) writes.
    ''' </summary>
    Private mTable As IdxMem
    ''' <summary>
    ''' Trimmed field names in template order; entry i belongs to entry i of _alignments, _lengths
    ''' and _startPositions, which InitTemplate fills in the same pass.
    ''' </summary>
    Friend _fieldNames As _idxMemSet
    ''' <summary>
    ''' Width of each template field; how GetString uses it depends on the matching _alignments
    ''' entry.
    ''' </summary>
    Friend _lengths As _idxMemSet
    ''' <summary>
    ''' Holds Alignment.Left or Alignment.Right for each field, which picks the padding branch in
    ''' GetString.
    ''' </summary>
    Friend _alignments As _idxMemSet
    ''' <summary>
    ''' Start column of each field, measured in the template with its markers removed.
    ''' </summary>
    Friend _startPositions As _idxMemSet
    ''' <summary>
    ''' Raw template length minus one, set by InitTemplate; GetString cuts its result to this many
    ''' characters, so it stays 0 until a template is set.
    ''' </summary>
    Private mMaxLine As Integer = 0
    Private mRptTemplate As String
    ''' <summary>
    ''' Set by Open; a second Open fails while it is set, and so does InitTemplate, so the template
    ''' must be set up before Open.
    ''' </summary>
    Private mRptOpen As Boolean = False
    ''' <summary>
    ''' Record reserved by SetIndex, or -1 when none is reserved; the parameterless AtIndex writes
    ''' use it once and then reset it to -1.
    ''' </summary>
    Friend _currentIndex As Integer
    ''' <summary>
    ''' Read each time a line is written, so a change affects only later records; it defaults to F10
    ''' in the constructor.
    ''' </summary>
    Friend _fontSize As IdxMem.Report_FontSize
    ''' <summary>
    ''' Style strings that FontTag puts before each line's text; OpenTag and CloseTag are written as
    ''' whole records by Open and Close.
    ''' </summary>
    Friend OpenTag As Object = ResourceStrings.GetString(771880975)
    Friend Style8 As Object = ResourceStrings.GetString(771865202)
    Friend Style8Bold As Object = ResourceStrings.GetString(771865046)
    Friend Style8Bul As Object = ResourceStrings.GetString(771864954)
    Friend Style10 As Object = ResourceStrings.GetString(771864577)
    Friend Style12 As Object = ResourceStrings.GetString(771866530)
    Friend Style14 As Object = ResourceStrings.GetString(771866478)
    Friend Style10Bold As Object = ResourceStrings.GetString(771866138)
    Friend Style10Bul As Object = ResourceStrings.GetString(771866047)
    Friend Style12Bold As Object = ResourceStrings.GetString(771865962)
    Friend Style12Bul As Object = ResourceStrings.GetString(771865615)
    Friend Style14Bold As Object = ResourceStrings.GetString(771859347)
    Private Style14Bul As Object = ResourceStrings.GetString(771859078)
    ''' <summary>
    ''' Appended after the escaped text of every line the Write methods produce.
    ''' </summary>
    Friend LineSuffix As Object = ResourceStrings.GetString(771858997)
    Friend CloseTag As Object = ResourceStrings.GetString(771859034)

    ''' <summary>
    ''' Starts with an empty _fieldNames so that GetString called before InitTemplate fails its
    ''' count check instead of hitting Nothing; the other field sets are created only by
    ''' InitTemplate.
    ''' </summary>
    Friend Sub New(ByVal Parent As IdxMem)
        Try
            Me.mTable = Parent
            Me._fieldNames = New _idxMemSet
            Me._fontSize = IdxMem.Report_FontSize.F10
            Me._currentIndex = -1
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Affects only records written after the call, because FontTag reads _fontSize at write time.
    ''' </summary>
    Public WriteOnly Property SetFontSize As IdxMem.Report_FontSize
        Set(value As IdxMem.Report_FontSize)
            Try
                Me._fontSize = value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Appends DataToWrite as a new styled line through WriteText after the access check; returns
    ''' False when access is refused or an error is logged.
    ''' </summary>
    Public Function WriteData(ByVal DataToWrite As String) As Boolean
        Try
            WriteData = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771858603), False) = False Then
                WriteData = False
                Exit Function
            End If
            Me.WriteText(DataToWrite)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteData = False
        End Try
    End Function

    ''' <summary>
    ''' Appends the input table's Report.GetString output, which is that table's own template filled
    ''' from its current lookups, as one new styled line.
    ''' </summary>
    Public Function WriteInputTable(ByVal ReportInputidxMem As IdxMem) As Boolean
        Try
            WriteInputTable = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771858603), False) = False Then
                WriteInputTable = False
                Exit Function
            End If
            Me.WriteRecord(ReportInputidxMem)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteInputTable = False
        End Try
    End Function

    ''' <summary>
    ''' Fills the record reserved by the last SetIndex, so SetIndex must be called first; each
    ''' reservation serves one call because the index is reset afterwards.
    ''' </summary>
    Public Function WriteInputAtIndex(ByVal ReportInputidxMem As IdxMem) As Boolean
        Try
            WriteInputAtIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771858637), False) = False Then
                WriteInputAtIndex = False
                Exit Function
            End If
            ' The exception is caught below, logged, and the call returns False.
            If Me._currentIndex = -1 Then
                Throw New ApplicationException(ResourceStrings.GetString(771858663))
            Else
                Me.WriteRecordAtIndex(ReportInputidxMem, Me._currentIndex)
                Me._currentIndex = -1
            End If
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteInputAtIndex = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the input table's report line into the given record; the access check runs against
    ''' the passed table's Setup, not mTable's, and _currentIndex is left untouched.
    ''' </summary>
    Public Function WriteInputAtIndex(ByVal idxMem As IdxMem, ByVal CurrentIndex As Integer) As Boolean
        Try
            WriteInputAtIndex = True
            If idxMem.Setup.ValidateAccess(ResourceStrings.GetString(771858637), False) = False Then
                WriteInputAtIndex = False
                Exit Function
            End If
            Me.WriteRecordAtIndex(idxMem, CurrentIndex)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteInputAtIndex = False
        End Try

    End Function


    ''' <summary>
    ''' Text counterpart of WriteInputAtIndex: it fills the record reserved by SetIndex and then
    ''' clears the reservation.
    ''' </summary>
    Public Function rptWriteDataAtIndex(ByVal DataForReport As String) As Boolean
        Try
            rptWriteDataAtIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771858520), False) = False Then
                rptWriteDataAtIndex = False
                Exit Function
            End If
            ' With no reservation it shows a message and returns False instead of going through
            ' the exception path.
            If Me._currentIndex = -1 Then
                Dialogs.ShowMessage(ResourceStrings.GetString(771858544))
                Return False
            End If
            Me.WriteTextAtIndex(DataForReport, Me._currentIndex)
            Me._currentIndex = -1
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            rptWriteDataAtIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Writes at a caller-supplied record index with no reservation check and without touching
    ''' _currentIndex.
    ''' </summary>
    Public Function rptWriteDataAtIndex(ByVal DataForReport As String, ByVal CurrentIndex As Integer) As Boolean
        Try
            rptWriteDataAtIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771858520), False) = False Then
                rptWriteDataAtIndex = False : Exit Function
            End If

            Me.WriteTextAtIndex(DataForReport, CurrentIndex)

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            rptWriteDataAtIndex = False
        End Try

    End Function

    ''' <summary>
    ''' Reserves a blank record for a later AtIndex write, so a line can be filled in after other
    ''' lines have been appended below it.
    ''' </summary>
    Public Function SetIndex() As Boolean
        Try
            SetIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771860453), False) = False Then
                SetIndex = False
                Exit Function
            End If
            Me.mTable.Data.Add()
            ' Reads Index right after Data.Add, so the call relies on Add leaving the new record
            ' current.
            Me._currentIndex = Me.mTable.Index
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            SetIndex = False
        End Try
    End Function

    ''' <summary>
    ''' Starts the report by writing OpenTag as its own record; it returns False without writing
    ''' when access is refused, the table has other than exactly one field, or the report is already
    ''' open.
    ''' </summary>
    Public Function Open() As Boolean
        Try
            Open = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771860230), False) = False Then
                Open = False : Exit Function
            End If
            If Me.mTable.Setup.CurrentTable._values.Count <> 1 Then
                Throw New ApplicationException(ResourceStrings.GetString(771860271))
            End If
            If Me.mRptOpen = True Then
                Throw New ApplicationException(ResourceStrings.GetString(771860323))
            End If

            Me.mTable.Data.Add()
            Me.mTable(0) = Me.OpenTag
            Me.mRptOpen = True
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Open = False
        End Try
    End Function

    ''' <summary>
    ''' Writes CloseTag as its own record; it fails without writing when Open has not succeeded.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Close = True
            If Me.mRptOpen = False Then
                Throw New ApplicationException(ResourceStrings.GetString(771860140))
            End If
            Me.mTable.Data.Add()
            Me.mTable(0) = Me.CloseTag
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Close = False
        End Try
    End Function

    ''' <summary>
    ''' Common path for adding a record: it appends a record and writes the style prefix, the
    ''' escaped report line of the input table and LineSuffix into item 0.
    ''' </summary>
    Friend Function WriteRecord(ByVal ReportInputidxMem As IdxMem) As Boolean
        Try
            WriteRecord = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771860206), False) = False Then
                WriteRecord = False
                Exit Function
            End If

            Me.mTable.Data.Add()
            Me.mTable(0) = Me.FontTag(Me._fontSize) & XMLFix(ReportInputidxMem.Report.GetString) & LineSuffix
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteRecord = False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites an existing record. It saves mTable.Index, switches to CurrentIndex, writes, and
    ''' then restores the index so that later appends keep the caller's position.
    ''' </summary>
    Friend Function WriteRecordAtIndex(ByVal ReportInputidxMem As IdxMem, ByVal CurrentIndex As Integer) As Boolean
        Try
            WriteRecordAtIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771859979), False) = False Then
                WriteRecordAtIndex = False
                Exit Function
            End If
            Dim i As Integer = Me.mTable.Index
            Me.mTable.Index = CurrentIndex

            Me.mTable(0) = Me.FontTag(Me._fontSize) & XMLFix(ReportInputidxMem.Report.GetString) & LineSuffix

            Me.mTable.Index = i
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteRecordAtIndex = False
        End Try
    End Function

    ''' <summary>
    ''' Text version of WriteRecord: it appends one record holding prefix, escaped text and suffix.
    ''' </summary>
    Friend Function WriteText(ByVal InputString As String) As Boolean
        Try
            WriteText = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771860031), False) = False Then
                WriteText = False
                Exit Function
            End If
            Me.mTable.Data.Add()
            Me.mTable(0) = FontTag(Me._fontSize) & _
                            XMLFix(InputString) & LineSuffix

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteText = False
        End Try
    End Function
    ''' <summary>
    ''' Same save, switch and restore of mTable.Index as WriteRecordAtIndex, but the line is built
    ''' from plain text.
    ''' </summary>
    Friend Function WriteTextAtIndex(ByVal InputString As String, ByVal CurrentIndex As Integer) As Boolean
        Try
            WriteTextAtIndex = True
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771860060), False) = False Then
                WriteTextAtIndex = False
                Exit Function
            End If
            Dim x As Integer = Me.mTable.Index
            Me.mTable.Index = CurrentIndex
            Me.mTable(0) = FontTag(Me._fontSize) & XMLFix(InputString) & LineSuffix
            Me.mTable.Index = x
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            WriteTextAtIndex = False
        End Try
    End Function

    ''' <summary>
    ''' Maps each of the twelve size and weight values to its style string; a value with no case is
    ''' logged and gives an empty prefix, so the line is still written without a style.
    ''' </summary>
    Friend Function FontTag(ByVal ReportFontSize As IdxMem.Report_FontSize) As String
        Dim ReturnFontSize As String = String.Empty
        Try
            Select Case ReportFontSize
                Case IdxMem.Report_FontSize.F10Bold
                    ReturnFontSize = Me.Style10Bold
                Case IdxMem.Report_FontSize.F10BUL
                    ReturnFontSize = Me.Style10Bul
                Case IdxMem.Report_FontSize.F10
                    ReturnFontSize = Me.Style10
                Case IdxMem.Report_FontSize.F12Bold
                    ReturnFontSize = Me.Style12Bold
                Case IdxMem.Report_FontSize.F12BUL
                    ReturnFontSize = Me.Style12Bul
                Case IdxMem.Report_FontSize.F12
                    ReturnFontSize = Me.Style12
                Case IdxMem.Report_FontSize.F14Bold
                    ReturnFontSize = Me.Style14Bold
                Case IdxMem.Report_FontSize.F14BUL
                    ReturnFontSize = Me.Style14Bul
                Case IdxMem.Report_FontSize.F14
                    ReturnFontSize = Me.Style14
                Case IdxMem.Report_FontSize.F8Bold
                    ReturnFontSize = Me.Style8Bold
                Case IdxMem.Report_FontSize.F8BUL
                    ReturnFontSize = Me.Style8Bul
                Case IdxMem.Report_FontSize.F8
                    ReturnFontSize = Me.Style8
                Case Else
                    Throw New ApplicationException(ResourceStrings.GetString(771860084))
            End Select

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            ReturnFontSize = String.Empty
        End Try
        Return ReturnFontSize
    End Function

    ''' <summary>
    ''' Stored in _alignments; Left comes from a first-and-third marker pair and Right from a
    ''' third-and-second marker pair.
    ''' </summary>
    Private Enum Alignment As Integer
        Right = 1
        Left = 2
    End Enum

    ''' <summary>
    ''' Parses rptTemplate and checks rptFields against the table. It returns the template with all
    ''' three marker kinds removed, or an empty string on refusal or error; in the error case the
    ''' field sets may be left half built.
    ''' </summary>
    Public Function InitTemplate(ByVal rptTemplate As String, ByVal rptFields As String) As String
        InitTemplate = String.Empty

        Try
            If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771859872), False) = False Then Exit Function
            If Me.mRptOpen = True Then Throw New ApplicationException(ResourceStrings.GetString(771859905))

            Dim LineTruncated As Boolean = False
            If rptTemplate.Length = 0 Then Throw New ApplicationException(ResourceStrings.GetString(771859810))
            ' Example: a 40-character template gives mMaxLine 39, the cap that GetString applies.
            Me.mMaxLine = rptTemplate.Length - 1

            Dim lstBuildStart As Integer = -1
            Dim lstBuildNext As Integer = -1
            Dim lstBuildEndLen As Integer = -1
            Dim lstBuildEnd As Integer = -1
            Dim lstBuildStartLen As Integer = -1
            Dim lstBuildLength As Integer = 0
            Dim lstActualLength As Integer = 0
            ' New sets on each call, so fields from an earlier template do not carry over.
            Me._alignments = New _idxMemSet : Me._lengths = New _idxMemSet : Me._startPositions = New _idxMemSet
            For charIndex As Integer = 0 To rptTemplate.Length - 1
                If rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859691) _
                Or rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859683) _
                Or rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859707) Then lstActualLength += 1
                'check for template startstructureElements
                If rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859691) Then
                    ' The first marker opens a left-aligned field and records its position in the
                    ' marker-free text (lstBuildNext) and in the raw text (lstBuildEnd).
                    lstBuildNext = lstBuildLength
                    lstBuildEnd = charIndex
                    ' A first marker is rejected while a right-aligned field opened by the third
                    ' marker is still pending; the message gives the 1-based raw position.
                    If lstBuildStart >= 0 Then Throw New ApplicationException(ResourceStrings.GetString(771859699) & (charIndex + 1).ToString)
                ElseIf rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859707) Then
                    ' The third marker either closes a pending left field or, when none is
                    ' pending, opens a right field.
                    If lstBuildNext >= 0 Then
                        Me._alignments.Add(Alignment.Left)
                        ' Example: first marker at raw index 3 with 3 plain characters before it,
                        ' third marker at raw index 9, giving start 2 and length 6.
                        Me._startPositions.Add(lstBuildNext - 1)
                        Me._lengths.Add(charIndex - lstBuildEnd)
                        lstBuildNext = -1
                        lstBuildEndLen = -1
                        lstBuildEnd = -1
                        If lstBuildEndLen >= 0 Or lstBuildStart >= 0 Then Throw New ApplicationException(ResourceStrings.GetString(771859559) & rptTemplate)
                    Else
                        ' Opens a right-aligned field: the start is the current position in the
                        ' marker-free text, and lstBuildStartLen is the raw index just past the
                        ' marker.
                        lstBuildStart = lstBuildLength
                        lstBuildStartLen = charIndex + 1
                    End If

                ElseIf rptTemplate.Substring(charIndex, 1) = ResourceStrings.GetString(771859683) Then
                    ' The second marker closes only a right-aligned field, so it is rejected while
                    ' a left field is pending or when no right field is open.
                    If lstBuildNext >= 0 Then Throw New ApplicationException(ResourceStrings.GetString(771861448))
                    If lstBuildStart < 0 Then Throw New ApplicationException(ResourceStrings.GetString(771861278))
                    Me._alignments.Add(Alignment.Right)
                    ' Example: third marker at raw index 4 and second marker at raw index 12 give
                    ' lstBuildStartLen 5 and length 12 - 5 - 1 = 6, with start 4.
                    Me._lengths.Add(charIndex - lstBuildStartLen - 1)
                    Me._startPositions.Add(lstBuildStart)
                    lstBuildEndLen = -1
                    lstBuildNext = -1
                    lstBuildStart = -1
                    lstBuildStartLen = -1
                    lstBuildEnd = -1
                Else
                    ' Only non-marker characters advance the position, so stored start positions
                    ' refer to the template after the markers are removed.
                    lstBuildLength += 1
                End If
            Next

            'Split the field list into field names
            Dim lstNdxTemplateFieldStart As Integer = 0
            Me._fieldNames = New _idxMemSet
            For i As Integer = 0 To rptFields.Length - 1
                ' A name ends at each separator or at the last character; on the last character i
                ' is bumped so that Substring includes it.
                If i = rptFields.Length - 1 Or rptFields.Substring(i, 1) = ResourceStrings.GetString(771874778) Then
                    If i = rptFields.Length - 1 Then i += 1
                    ' Example: with 7 characters and a separator at index 3, the names are
                    ' characters 0 to 2 and then Substring(4, 3); an empty rptFields gives no
                    ' names.
                    Me._fieldNames.Add(rptFields.Substring(lstNdxTemplateFieldStart, i - lstNdxTemplateFieldStart).Trim)
                    lstNdxTemplateFieldStart = i + 1
                End If
            Next

            ' Each marker-delimited field needs exactly one name, matched by order.
            If Me._fieldNames.Count <> Me._startPositions.Count Then Throw New ApplicationException( _
                                 ResourceStrings.GetString(771861334) & Me._startPositions.Count.ToString & ResourceStrings.GetString(771861182) _
                                 & Me._fieldNames.Count.ToString & ResourceStrings.GetString(771874794))

            'Check that each field name exists, otherwise throw an exception
            Dim TrimmedField As String
            Dim fieldIndex As Integer
            For i As Integer = 0 To Me._fieldNames.Count - 1
                TrimmedField = CStr(Me._fieldNames.Item(i))
                ' The lookup key is the uppercased name padded to 20. BinarySearch needs
                ' CurrentTable._sortedValues to be sorted, and a negative result means the name is not a
                ' field of this table.
                fieldIndex = Me.mTable.Setup.CurrentTable._sortedValues.BinarySearch(Me.mTable.Util.PadString(TrimmedField.ToUpper, 20))

                ' An unknown name stops the whole setup, and mRptTemplate keeps its earlier value.
                If fieldIndex < 0 Then Throw New ApplicationException(ResourceStrings.GetString(771861222) & TrimmedField & ResourceStrings.GetString(771861011))

            Next

            InitTemplate = rptTemplate
            InitTemplate = InitTemplate.Replace(ResourceStrings.GetString(771859691), String.Empty)
            InitTemplate = InitTemplate.Replace(ResourceStrings.GetString(771859683), String.Empty)
            InitTemplate = InitTemplate.Replace(ResourceStrings.GetString(771859707), String.Empty)
            ' Stored only after every check passes.
            Me.mRptTemplate = InitTemplate

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Builds one line from the current lookup values: fields are placed left to right at their
    ''' start columns and padded or cut to width, and the line is then capped at mMaxLine.
    ''' </summary>
    Public Function GetString() As String
        GetString = String.Empty

        ' This check runs outside the Try, so an exception from ValidateAccess here is not logged
        ' by this method.
        If Me.mTable.Setup.ValidateAccess(ResourceStrings.GetString(771859872), False) = False Then Exit Function

        Try
            ' The constructor leaves _fieldNames empty, so calling this before a successful
            ' InitTemplate returns an empty string.
            If Me._fieldNames.Count = 0 Then Throw New ApplicationException(ResourceStrings.GetString(771861081))
            GetString = String.Empty
            Dim lstBuildDataCount As Integer
            Dim lstBuildValue As String
            Dim lstBuildConCount As Integer
            Dim lstBuildMXCount As Integer
            Dim lstActualLength As Integer
            Dim lstBuildLength As Integer
            Dim lstLenRemEnd As Integer
            Dim lstLenRemStart As Integer
            For lstBuildDataCount = 0 To Me._fieldNames.Count - 1
                lstBuildValue = Me.mTable.Setup.GetLookupValue(CStr(Me._fieldNames.Item(lstBuildDataCount)))
                If Me._alignments.Item(lstBuildDataCount) = Alignment.Left Then
                    lstBuildLength = CInt(Me._lengths.Item(lstBuildDataCount))
                    lstActualLength = CInt(Me._startPositions.Item(lstBuildDataCount))
                    ' The pad string is appended once for each value from the current length up to
                    ' the start inclusive, so with start 2 and an empty line it is appended 3
                    ' times.
                    For lstBuildConCount = GetString.Length To lstActualLength
                        GetString += ResourceStrings.GetString(771874786)
                    Next
                    ' A left field shows at most length - 1 characters of its value; with length
                    ' 6, "abcdefgh" becomes "abcde".
                    If lstBuildValue.Length > lstBuildLength - 1 Then lstBuildValue = lstBuildValue.Substring(0, lstBuildLength - 1)
                    ' Pads the value up to length - 1 pad units; with length 6, "abc" gets 2 pad
                    ' strings appended.
                    For lstBuildMXCount = lstBuildValue.Length To lstBuildLength - 2
                        lstBuildValue += ResourceStrings.GetString(771874786)
                    Next
                    GetString += lstBuildValue
                ElseIf Me._alignments.Item(lstBuildDataCount) = Alignment.Right Then
                    lstLenRemStart = CInt(Me._startPositions.Item(lstBuildDataCount))
                    lstLenRemEnd = CInt(Me._lengths.Item(lstBuildDataCount))
                    ' Unlike the left branch, this stops one short of the start, appending start -
                    ' current length pad strings.
                    For lstBuildConCount = GetString.Length To lstLenRemStart - 1
                        GetString += ResourceStrings.GetString(771874786)
                    Next
                    ' An overlong value keeps its rightmost lstLenRemEnd characters, because right
                    ' alignment cuts from the front.
                    If lstBuildValue.Length > lstLenRemEnd Then lstBuildValue = lstBuildValue.Substring(lstBuildValue.Length - lstLenRemEnd, lstLenRemEnd)
                    Dim tDash As String = ResourceStrings.GetString(771860922)
                    If lstLenRemEnd - lstBuildValue.Length + 1 > 0 Then
                        ' Takes a leading part of that string, length - value length + 1
                        ' characters long; with length 6 and "abc" that is 4. If the string is
                        ' shorter, Substring throws, the error is logged, and the partial line
                        ' built so far is returned.
                        tDash = tDash.Substring(0, lstLenRemEnd - lstBuildValue.Length + 1)
                    Else
                        tDash = String.Empty
                    End If
                    GetString += tDash & lstBuildValue
                End If

            Next

            ' Fields placed past the template width are cut off here, not rejected.
            If GetString.Length > Me.mMaxLine Then GetString = GetString.Substring(0, Me.mMaxLine)

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Applies five fixed substitutions, each pair read from ResourceStrings. Each test runs on the
    ''' original InputString, but each Replace runs on the result so far, so later pairs also see
    ''' text produced by earlier ones. InputString is not changed, and on error the result is
    ''' whatever had been built.
    ''' </summary>
    Public Function XMLFix(ByRef InputString As String) As String
        XMLFix = String.Empty
        Try
            XMLFix = InputString
            If InputString.Contains(ResourceStrings.GetString(771860782)) Then XMLFix = XMLFix.Replace(ResourceStrings.GetString(771860782), ResourceStrings.GetString(771860774))
            If InputString.Contains(ResourceStrings.GetString(771860794)) Then XMLFix = XMLFix.Replace(ResourceStrings.GetString(771860794), ResourceStrings.GetString(771860786))
            If InputString.Contains(ResourceStrings.GetString(771860809)) Then XMLFix = XMLFix.Replace(ResourceStrings.GetString(771860809), ResourceStrings.GetString(771860801))
            If InputString.Contains(ResourceStrings.GetString(771874091)) Then XMLFix = XMLFix.Replace(ResourceStrings.GetString(771874091), ResourceStrings.GetString(771860820))
            If InputString.Contains(ResourceStrings.GetString(771860841)) Then XMLFix = XMLFix.Replace(ResourceStrings.GetString(771860841), ResourceStrings.GetString(771860833))
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Function


End Class
