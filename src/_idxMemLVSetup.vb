''' <summary>
''' Holds the list-view display settings for an IdxMem parent: a default column width, a record cap,
''' a field chosen by index whose blank value skips rows, a cancel flag and a resize lock. Most
''' setters first call the parent's ListView.CheckPreconditions, then compare a field index with the
''' last index of the current table's values, then write into per-field arrays on Setup.Schema or
''' into a local field. Accessors log exceptions through ErrorLogger.ShowException instead of
''' rethrowing, so a set that fails a check stores nothing and a failed get returns the type's
''' default or an empty string.
''' </summary>
Public Class _idxMemLVSetup
	Dim m_eParent As IdxMem
	Protected _lvwWidth As Integer = 80
	Protected _lvwMax As Integer = 0
	''' <summary>
	''' Starts at IdxMem.eField.FieldIsNotDefined and keeps that value until SkipFieldIsBlank is
	''' given an index that passes its checks.
	''' </summary>
	Protected _lvwSkipFieldBlank As IdxMem.eField = IdxMem.eField.FieldIsNotDefined
	Protected _UseidxMemListview As Boolean = True
	Protected _ForbidResize As Boolean = False
	Protected _NoResize As Boolean = False
	Protected _CancelRequest As Boolean = False
	''' <summary>
	''' Every setter reaches ListView, Setup and Schema through this parent, so a Nothing parent
	''' sends each such call into the logger.
	''' </summary>
	Public Sub New(ByVal Parent As IdxMem)
		m_eParent = Parent
	End Sub
	Property CancelRequest() As Boolean
		Get
			Try
				Return _CancelRequest
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_CancelRequest = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Public Property DefaultWidth() As Integer
		Get
			Try
				Return _lvwWidth
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				' After the check, the width is stored and then copied into every slot of
				' Schema._columnWidths, which overwrites any per-field width from SetColumnWidth;
				' with three columns and a value of 120, all three widths become 120.
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771880362), True)
				_lvwWidth = value
				For x = 0 To m_eParent.Setup.Schema._columnWidths.Count - 1
					m_eParent.Setup.Schema._columnWidths(x) = value
				Next
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Public Property MaxRecords() As Integer
		Get
			Try
				Return _lvwMax
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771880412), True)
				_lvwMax = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Public Property SkipFieldIsBlank() As Integer
		Get
			Try
				Return _lvwSkipFieldBlank
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771880437), True)
				' The index is compared with the last valid position; with 5 values in the current
				' table, 5 or more throws and 4 is accepted.
				If value > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771880228) + value.ToString + IndexFlags._defaultTitle)
				End If
				_lvwSkipFieldBlank = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	WriteOnly Property SetColumnWidth(ByVal FieldEnum As Integer) As Integer
		Set(ByVal value As Integer)
			Try
				' The flag is True only while the width is written, and it is cleared after
				' the write, whether or not it succeeds.
				m_eParent.ListView.idxMemHandlingEvent = True
				' The same last-index test is made against the current table's values before
				' writing into Schema._columnWidths at that position.
				If FieldEnum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771880013) + FieldEnum.ToString + IndexFlags._defaultTitle)
				End If
				' Only this field's slot changes; a later DefaultWidth set replaces it along with
				' all the others.
				m_eParent.Setup.Schema._columnWidths(FieldEnum) = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			Finally
				m_eParent.ListView.idxMemHandlingEvent = False
			End Try
		End Set
	End Property
	Property ColAlias(ByVal FieldEnum As Integer) As String
		Get
			Try
				' Unlike the width and format settings, this uses ValidateAccess. A failed check
				' returns an empty string on get and leaves the alias unchanged on set.
				If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881871), False) Then
					Return String.Empty
				End If
				If FieldEnum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771881896) + FieldEnum.ToString + IndexFlags._defaultTitle)
				End If
				Return m_eParent.Setup.Schema._columnTitles(FieldEnum)
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
				Return String.Empty
			End Try
		End Get
		Set(ByVal value As String)
			Try
				If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881871), False) Then
					Return
				End If
				If FieldEnum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771881896) + FieldEnum.ToString + IndexFlags._defaultTitle)
				End If
				m_eParent.Setup.Schema._columnTitles(FieldEnum) = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Default Property SetFieldStringFormat(ByVal FieldEnum As Integer) As String
		Get
			Dim s As String = String.Empty
			Try
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771880297), True)
				' FieldIsNotDefined is rejected before the range test, so that value never reaches
				' the _columnFormats lookup.
				If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
				If FieldEnum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771880086) + FieldEnum.ToString + ResourceStrings.GetString(771871387) + CStr(m_eParent.Setup.CurrentTable._values.Count))
				End If
				s = m_eParent.Setup.Schema._columnFormats(FieldEnum)
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			' When any check throws, s is still the empty string set at the start, so callers get
			' an empty format.
			Return s
		End Get
		Set(ByVal value As String)
			Try
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771880171), True)
				If FieldEnum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
				If FieldEnum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771880086) + FieldEnum.ToString + ResourceStrings.GetString(771871387) + CStr(m_eParent.Setup.CurrentTable._values.Count))
				End If
				m_eParent.Setup.Schema._columnFormats(FieldEnum) = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Property ForbidResize() As Boolean
		Get
			Try
				' Unlike the DefaultWidth and MaxRecords getters, this getter also runs
				' CheckPreconditions, so reading the flag can be refused as well as writing it.
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771879958), True)
				Return _ForbidResize
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				m_eParent.ListView.CheckPreconditions(ResourceStrings.GetString(771879958), True)
				_ForbidResize = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
End Class
