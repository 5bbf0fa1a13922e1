''' <summary>
''' Holds read settings for an IdxMem parent: a duplicate-field-name switch, a record cap, a cancel
''' flag and a skip-blank setting for each field. The default indexed property SkipBlankRecords is
''' the only one that touches the parent: after ValidateAccess and the field checks, it reads or
''' writes that field's entry in Setup.Schema.SkipBlankField, and every successful set also turns on
''' Schema.SkipBlankRecords. The other properties only store values locally. Each accessor logs
''' exceptions through ErrorLogger.ShowException instead of rethrowing.
''' </summary>
Public Class _idxMemReadOptions
	Protected _AllowDuplicateFields As Boolean = False
	Protected _MaxRecords As Integer
	Protected _SkipBlankRecords As Boolean = False
	Protected _CancelRequest As Boolean = False
	Dim m_eParent As IdxMem
	Friend Sub New(ByVal Parent As IdxMem)
		m_eParent = Parent
		_MaxRecords = 0
	End Sub
	' ====================================================================================
	Default Property SkipBlankRecords(ByVal FieldENum As Integer) As Boolean
		Get
			Try
				' A refused access check returns Nothing, which is False for a Boolean, the same
				' answer as a field that is not skipped.
				If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881945), False) Then Return Nothing
				' FieldIsNotDefined is rejected before the range test.
				If FieldENum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
				' With 4 values in the current table, index 4 or above throws and 3 is the highest
				' accepted.
				If FieldENum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771881972) + FieldENum.ToString + ResourceStrings.GetString(771871387) + CStr(m_eParent.Setup.CurrentTable._values.Count))
				End If
				' Any entry that is not empty reads as True, so the stored text True reads back as
				' True.
				If m_eParent.Setup.Schema.SkipBlankField(FieldENum) = String.Empty Then
					Return False
				Else
					Return True
				End If
			Catch ex As Exception
				' After a logged exception the getter ends without a Return and yields False.
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881945), False) Then Return
				If FieldENum = IdxMem.eField.FieldIsNotDefined Then Throw New Exception(ResourceStrings.GetString(771871739))
				If FieldENum > m_eParent.Setup.CurrentTable._values.Count - 1 Then
					Throw New Exception(ResourceStrings.GetString(771881972) + FieldENum.ToString + ResourceStrings.GetString(771871387) + CStr(m_eParent.Setup.CurrentTable._values.Count))
				End If
				' False is stored as an empty entry, which reads back as False.
				m_eParent.Setup.Schema.SkipBlankField(FieldENum) = If(value, value.ToString, String.Empty)
				' This is set to True on every successful set, including a set to False, and it is
				' never cleared here.
				m_eParent.Setup.Schema.SkipBlankRecords = True
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	' =====================================================================================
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
	' ====================================================================================
	Property AllowDuplicateFieldNames() As Boolean
		Get
			Try
				Return _AllowDuplicateFields
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_AllowDuplicateFields = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	' ====================================================================================
	Property MaxRecords() As Integer
		Get
			Try
				Return _MaxRecords
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				_MaxRecords = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
End Class
