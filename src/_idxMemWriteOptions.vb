''' <summary>
''' Options applied when records are written. Contains is set by DB.DBFormat.
''' </summary>
Public Class _idxMemWriteOptions
	Dim m_eParent As IdxMem
	Public Property Contains As Boolean
	Friend Sub New(ByVal Parent As IdxMem)
		m_eParent = Parent
	End Sub
End Class
