''' <summary>
''' Builds closed tables and reads their columns back, as a user of IdxMem would.
''' </summary>
Public Module Tables
    Public Function Make(ByVal ParamArray names As String()) As IdxMem
        Dim tbl As New IdxMem
        For i As Integer = 0 To names.Length - 1
            tbl.Setup(i) = names(i)
        Next
        tbl.Setup.Close()
        Return tbl
    End Function

    Public Sub AddRow(ByVal tbl As IdxMem, ByVal ParamArray values As String())
        tbl.Data.Add()
        For i As Integer = 0 To values.Length - 1
            tbl(i) = values(i)
        Next
    End Sub

    ''' <summary>
    ''' The values of one field, row by row, joined with commas.
    ''' </summary>
    Public Function Column(ByVal tbl As IdxMem, ByVal field As Integer) As String
        Dim values As New List(Of String)
        For i As Integer = 0 To tbl.Count - 1
            tbl.Index = i
            values.Add(tbl(field))
        Next
        Return String.Join(",", values)
    End Function
End Module
