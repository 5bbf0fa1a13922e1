' Stand-in for System.Data.OleDb, built only off Windows: Mono does not implement OleDb (a new
' OleDbConnection throws, and an OleDbCommand's finalizer ends the process). There is no JET
' engine here: Open succeeds only when the file named by Data Source exists, schema reads give
' an empty table, and commands refuse.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Public Property ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = ConnectionString
            Dim source As Object = Nothing
            builder.TryGetValue("Data Source", source)
            If source Is Nothing OrElse Not IO.File.Exists(CStr(source)) Then
                Throw New InvalidOperationException("no JET database file: " & CStr(source))
            End If
        End Sub

        Public Sub Close()
        End Sub

        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Return New DataTable()
        End Function
    End Class

    Public Class OleDbCommand
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Throw New NotSupportedException("no JET engine here")
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly _values As New Collections.Generic.List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            _values.Add(value)
        End Sub
    End Class

End Namespace
