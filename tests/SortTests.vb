''' <summary>
''' Checks Sort. After Initialize, each Add names a key field, optionally with a width, and Sort
''' reorders whole rows by those keys in turn. Text sorts without regard to case. Numeric, Double_
''' and Decimal_ fields sort by value rather than as text, and DateOnly fields are sorted as well.
''' Sorted builds a one-field table of the given type and returns its values in sorted order.
''' </summary>
Public Class SortTests
    Private Shared Function Sorted(ByVal type As IdxMem.DataType, ByVal ParamArray values As String()) As String
        Dim tbl As IdxMem = Make("Value")
        tbl.Setup.SetFieldType(0) = type
        For Each value As String In values
            AddRow(tbl, value)
        Next
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        Assert.True(tbl.Sort.Sort())
        Return Column(tbl, 0)
    End Function

    <Fact>
    Public Sub SortReordersTextRows()
        Dim tbl As IdxMem = Make("Name", "City")
        AddRow(tbl, "carl", "Rome")
        AddRow(tbl, "Ann", "Oslo")
        AddRow(tbl, "bob", "Pisa")
        Assert.True(tbl.Sort.Initialize())
        Assert.True(tbl.Sort.Add(0))
        Assert.True(tbl.Sort.Sort())
        ' Lower-case "bob" and "carl" fall after "Ann", so case is ignored, and each City moves
        ' with its row.
        Assert.Equal("Ann,bob,carl", Column(tbl, 0))
        Assert.Equal("Oslo,Pisa,Rome", Column(tbl, 1))
        AddRow(tbl, "abe", "Bonn")
        Assert.True(tbl.Sort.Initialize())
        ' Sorting on City alone, with width 8, orders the rows Bonn, Oslo, Pisa, Rome, which puts
        ' the new row first.
        Assert.True(tbl.Sort.Add(1, 8))
        Assert.True(tbl.Sort.Sort())
        Assert.Equal("abe,Ann,bob,carl", Column(tbl, 0))
    End Sub

    <Fact>
    Public Sub TypedFieldsSortByValue()
        ' As text, "10" and "100" would come before "9"; by value the order is 9, 10, 100.
        Assert.Equal("9,10,100", Sorted(IdxMem.DataType.Numeric, "100", "9", "10"))
        Assert.Equal("2.5,10.25,100", Sorted(IdxMem.DataType.Double_, "10.25", "100", "2.5"))
        ' The values differ only in the sixth decimal place and still sort apart.
        Assert.Equal("1.000001,1.000002", Sorted(IdxMem.DataType.Decimal_, "1.000002", "1.000001"))
        Assert.Equal("2023-12-31,2024-02-01", Sorted(IdxMem.DataType.DateOnly, "2024-02-01", "2023-12-31"))
    End Sub

    <Fact>
    Public Sub TwoFieldSortOrdersByTheFirstThenTheSecond()
        Dim tbl As IdxMem = Make("City", "Age")
        tbl.Setup.SetFieldType(1) = IdxMem.DataType.Numeric
        AddRow(tbl, "Oslo", "10")
        AddRow(tbl, "Bergen", "30")
        AddRow(tbl, "Oslo", "9")
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        ' Age, the second key, breaks the tie between the two Oslo rows by value, so 9 comes
        ' before 10.
        tbl.Sort.Add(1, 25)
        Assert.True(tbl.Sort.Sort())
        Assert.Equal("Bergen,Oslo,Oslo", Column(tbl, 0))
        Assert.Equal("30,9,10", Column(tbl, 1))
    End Sub

    <Fact>
    Public Sub AddBeforeInitializeIsRejected()
        Dim tbl As IdxMem = Make("Name")
        Using dialogs As New DialogCatcher
            ' Adding a sort key before Sort.Initialize is refused with a dialog.
            Assert.False(tbl.Sort.Add(0))
            Assert.Contains("[771881674]", dialogs.AllText)
        End Using
    End Sub
End Class
