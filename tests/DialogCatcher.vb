Imports System.Reflection

''' <summary>
''' Closes the modal message boxes that the library shows, from a Windows Forms timer on the
''' test's thread, and keeps their text.
''' </summary>
Public NotInheritable Class DialogCatcher
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private WithEvents CloseTimer As New Timer With {.Interval = 20}

    Public Sub New()
        CloseTimer.Start()
    End Sub

    Public ReadOnly Property AllText As String
        Get
            Return String.Join(vbLf, Texts)
        End Get
    End Property

    Private Sub CloseModal(ByVal sender As Object, ByVal e As EventArgs) Handles CloseTimer.Tick
        For Each form As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form))
            If form.Modal Then
                Dim field As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Texts.Add(If(field Is Nothing, form.Text, CStr(field.GetValue(form))))
                form.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseTimer.Dispose()
    End Sub
End Class
