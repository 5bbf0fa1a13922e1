''' <summary>
''' Holds optional references to a progress form, bar, group box and label supplied by the caller,
''' and updates them during long operations. ProgressInterval resets the bar to run from 0 to Total
''' and returns how many records pass between updates; ProgressPosition then moves the bar and the
''' label and calls Application.DoEvents so the window repaints. Each control is tested for Nothing
''' first, so the code runs with none of them set. The Clear methods act only when ProgressForm is
''' also set, and they write through the parent's Progress object.
''' </summary>
Public Class _idxMemProgress
	Protected _ProgressBar As System.Windows.Forms.ProgressBar = Nothing
	Protected _ProgressForm As System.Windows.Forms.Form = Nothing
	Protected _ProgressGroupBox As System.Windows.Forms.GroupBox = Nothing
	Protected _ProgressLabel As System.Windows.Forms.Label = Nothing
	Dim m_eParent As IdxMem
	Friend Sub New(ByVal Parent As IdxMem)
		Try
			m_eParent = Parent
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
	Property ProgressBar() As System.Windows.Forms.ProgressBar
		Get
			Try
				Return _ProgressBar
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return Nothing
		End Get
		Set(ByVal value As System.Windows.Forms.ProgressBar)
			Try
				_ProgressBar = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Property ProgressForm() As System.Windows.Forms.Form
		Get
			Try
				Return _ProgressForm
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return Nothing
		End Get
		Set(ByVal value As System.Windows.Forms.Form)
			Try
				_ProgressForm = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Property ProgressGroupBox() As System.Windows.Forms.GroupBox
		Get
			Try
				Return _ProgressGroupBox
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return Nothing
		End Get
		Set(ByVal value As System.Windows.Forms.GroupBox)
			Try
				_ProgressGroupBox = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	Property ProgressLabel() As System.Windows.Forms.Label
		Get
			Try
				Return _ProgressLabel
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return Nothing
		End Get
		Set(ByVal value As System.Windows.Forms.Label)
			Try
				_ProgressLabel = value
			Catch ex As Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property
	''' <summary>
	''' Sets the bar's range to Total and returns how many records pass between two updates.
	''' </summary>
	Friend Function ProgressInterval(ByVal Total As Integer) As Integer
		If ProgressBar IsNot Nothing Then
			ProgressBar.Minimum = 0
			' A negative Total is raised to 0, so the range stays 0 or above.
			ProgressBar.Maximum = Math.Max(Total, 0)
			' Value is reset after the range is set, because a ProgressBar throws when Value falls
			' outside Minimum to Maximum.
			ProgressBar.Value = 0
		End If
		' Integer division gives about one update per hundredth of the work: Total 2500 gives 25,
		' while Total 50 gives 0, which is raised to 1 so that every record updates.
		Return Math.Max(1, Total \ 100)
	End Function
	''' <summary>
	''' Moves the bar and the label to Position of Total, or to the end when Finished.
	''' </summary>
	Friend Sub ProgressPosition(ByVal Position As Integer, ByVal Total As Integer, ByVal Finished As Boolean)
		' Finished forces Position to Total, so the final call shows a full bar and a label such
		' as 250/250.
		If Finished Then Position = Total
		' Position is clamped to 0 through Maximum so the assignment cannot throw; with Position
		' 120 and Maximum 100, the bar shows 100.
		If ProgressBar IsNot Nothing Then ProgressBar.Value = Math.Min(Math.Max(Position, 0), ProgressBar.Maximum)
		' The label uses Position before clamping, so it can show a number the bar does not reach.
		If ProgressLabel IsNot Nothing Then ProgressLabel.Text = Position & "/" & Total
		' DoEvents processes pending window messages so the controls repaint during a loop; other
		' event handlers can also run at this point.
		System.Windows.Forms.Application.DoEvents()
	End Sub
	Public Sub ClearProgressBar()
		Try
			' And evaluates both tests, which is harmless here because each is only a property
			' read.
			If ProgressForm IsNot Nothing And ProgressBar IsNot Nothing Then
				m_eParent.Progress.ProgressBar.Value = 0
				System.Windows.Forms.Application.DoEvents()
			End If
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
	Public Sub ClearProgressLabel()
		Try
			If ProgressForm IsNot Nothing And ProgressLabel IsNot Nothing Then
				m_eParent.Progress.ProgressLabel.Text = String.Empty
				System.Windows.Forms.Application.DoEvents()
			End If
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
	Public Sub ClearProgressGroupBox()
		Try
			If ProgressForm IsNot Nothing And ProgressGroupBox IsNot Nothing Then
				m_eParent.Progress.ProgressGroupBox.Text = String.Empty
				System.Windows.Forms.Application.DoEvents()
			End If
		Catch ex As Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub
End Class
