''' <summary>
''' Thin front for the parent's lookup engine. Every lookup first passes Setup.ValidateAccess,
''' then sets the engine's find-all flag, then runs LookupExe.
''' </summary>
Public Class _idxMemLookup
	Dim m_eParent As IdxMem
	Friend _lookupFields As _idxMemSet
	Friend _lookupTypes As _idxMemSet
	Friend _needsSort As Boolean = False
	Friend Sub New(ByVal Parent As IdxMem)
		Try
			m_eParent = Parent
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
	Public Function Lookup(ByVal MainTable As IdxMem) As Boolean
		Try
			If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881233), False) Then
				Return False
			End If
			' The flag lives on the shared engine and persists between calls, so each lookup
			' sets it rather than relying on what an earlier multi-key call left.
			m_eParent.Sort.m_FindAll = False
			Return m_eParent.Sort.LookupExe(MainTable)
		Catch ex As Exception
			' With DebugMode off, the exception is kept on Debug and rethrown carrying only its
			' message. With DebugMode on, it is shown and the call returns Nothing, which is
			' False for a Boolean.
			If Not m_eParent.Debug.DebugMode Then
				m_eParent.Debug.Exception = ex
				Throw New ApplicationException(ex.Message)
			End If
			ErrorLogger.ShowException(ex, String.Empty)
			Return Nothing
		End Try
	End Function
	Public Function Lookup(ByVal LookupString As String) As Boolean
		Try
			If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881233), False) Then
				Return False
			End If
			m_eParent.Sort.m_FindAll = False
			Return m_eParent.Sort.LookupExe(LookupString)
		Catch ex As Exception
			If Not m_eParent.Debug.DebugMode Then
				m_eParent.Debug.Exception = ex
				Throw New ApplicationException(ex.Message)
			End If
			ErrorLogger.ShowException(ex, String.Empty)
			Return Nothing
		End Try
	End Function
	Public Function LookupMultiKey(ByVal MainTable As IdxMem) As Boolean
		Try
			If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881268), False) Then
				Return False
			End If
			' A multi-key lookup differs from Lookup only by this True flag.
			m_eParent.Sort.m_FindAll = True
			Return m_eParent.Sort.LookupExe(MainTable)
		Catch ex As Exception
			If Not m_eParent.Debug.DebugMode Then
				m_eParent.Debug.Exception = ex
				Throw New ApplicationException(ex.Message)
			End If
			ErrorLogger.ShowException(ex, String.Empty)
			Return Nothing
		End Try
	End Function
	Public Sub Initialize()
		Try
			' Only the engine's lookup count is reset. The find-all flag and both sets keep
			' their values.
			m_eParent.Sort.m_LookupCount = 0
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
	Public Function LookupMultiKey(ByVal LookupString As String) As Boolean
		Try
			If Not m_eParent.Setup.ValidateAccess(ResourceStrings.GetString(771881268), False) Then
				Return False
			End If
			m_eParent.Sort.m_FindAll = True
			Return m_eParent.Sort.LookupExe(LookupString)
		Catch ex As Exception
			If Not m_eParent.Debug.DebugMode Then
				m_eParent.Debug.Exception = ex
				Throw New ApplicationException(ex.Message)
			End If
			ErrorLogger.ShowException(ex, String.Empty)
			Return Nothing
		End Try
	End Function
End Class
