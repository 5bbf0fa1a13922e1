''' <summary>
''' Covers row editing through Data. Add appends a row filled with each field's SetFieldStringFormat
''' default and makes it current. InsertBeforeIndex and CopyAndAdd add rows relative to the current
''' Index. DeleteAtIndex leaves the row counted until ReIndex compacts the table, while
''' DeleteLastEntry removes the last row at once. SaveIndexedData and RestoreIndexedData set one
''' row's values aside and put them back, and CopyFieldsSameName copies between tables by matching
''' field names. Calls that need a current row or a non-empty table fail with a dialog.
''' </summary>
Public Class RowTests
    <Fact>
    Public Sub AddTakesTheColumnDefaults()
        Dim tbl As IdxMem = Make("Name", "Status")
        ' On a closed table this sets the value a new row starts with. Name has no default and
        ' starts empty.
        tbl.Setup.SetFieldStringFormat(1) = "new"
        Assert.True(tbl.Data.Add())
        Assert.Equal(0, tbl.Index)
        Assert.Equal("", tbl(0))
        Assert.Equal("new", tbl(1))
    End Sub

    <Fact>
    Public Sub InsertBeforeIndexAddsABlankOrACopiedRow()
        Dim tbl As IdxMem = Make("Name")
        AddRow(tbl, "A")
        AddRow(tbl, "B")
        tbl.Index = 1
        ' With Index on B, False inserts a blank row before B. That new row is current, so the
        ' next line writes "new" into it, giving A, new, B.
        Assert.True(tbl.Data.InsertBeforeIndex(False))
        tbl(0) = "new"
        tbl.Index = 0
        ' True copies the current row, so a second A goes in before A.
        Assert.True(tbl.Data.InsertBeforeIndex(True))
        Assert.Equal("A,A,new,B", Column(tbl, 0))
        Assert.Equal(4, tbl.Count)
    End Sub

    <Fact>
    Public Sub InsertBeforeIndexRejectsAnEmptyTableAndNoCurrentRow()
        Dim tbl As IdxMem = Make("Name")
        Using dialogs As New DialogCatcher
            Assert.False(tbl.Data.InsertBeforeIndex(False))
            AddRow(tbl, "A")
            ' Rows exist but Index -1 means no current row, which gives a different message from
            ' the empty-table case.
            tbl.Index = -1
            Assert.False(tbl.Data.InsertBeforeIndex(False))
            Assert.Contains("[771872421]", dialogs.Texts(0))
            Assert.Contains("[771872259]", dialogs.Texts(1))
        End Using
    End Sub

    <Fact>
    Public Sub CopyAndAddCopiesTheCurrentRowAndNeedsOne()
        Dim tbl As IdxMem = Make("Name", "City")
        Using dialogs As New DialogCatcher
            Assert.False(tbl.Data.CopyAndAdd())
            Assert.Contains("[771872090]", dialogs.AllText)
        End Using
        AddRow(tbl, "A", "Oslo")
        ' The copy is appended at index 1 and becomes current, with every field of row 0.
        Assert.True(tbl.Data.CopyAndAdd())
        Assert.Equal(1, tbl.Index)
        Assert.Equal("A,A", Column(tbl, 0))
        Assert.Equal("Oslo,Oslo", Column(tbl, 1))
    End Sub

    <Fact>
    Public Sub DeleteAtIndexLeavesAHoleThatReIndexCompacts()
        Dim tbl As IdxMem = Make("Name")
        AddRow(tbl, "A")
        AddRow(tbl, "B")
        AddRow(tbl, "C")
        tbl.Index = 1
        ' The deleted row still counts until ReIndex removes it, leaving A and C.
        Assert.True(tbl.Data.DeleteAtIndex())
        Assert.Equal(3, tbl.Count)
        Assert.True(tbl.Data.ReIndex())
        Assert.Equal("A,C", Column(tbl, 0))
    End Sub

    <Fact>
    Public Sub DeleteLastEntryAndClear()
        Dim tbl As IdxMem = Make("Name")
        Using dialogs As New DialogCatcher
            Assert.False(tbl.Data.DeleteLastEntry())
            Assert.NotEmpty(dialogs.Texts)
        End Using
        AddRow(tbl, "A")
        AddRow(tbl, "B")
        ' DeleteLastEntry drops B at once, with no ReIndex needed.
        Assert.True(tbl.Data.DeleteLastEntry())
        Assert.Equal("A", Column(tbl, 0))
        tbl.Data.Clear()
        Assert.Equal(0, tbl.Count)
    End Sub

    <Fact>
    Public Sub RestoreIndexedDataPutsTheSavedRowBack()
        Dim tbl As IdxMem = Make("Name", "City")
        Using dialogs As New DialogCatcher
            ' Restoring before any save fails with a dialog.
            Assert.False(tbl.Data.RestoreIndexedData())
            Assert.Contains("[771872237]", dialogs.AllText)
        End Using
        AddRow(tbl, "A", "Oslo")
        AddRow(tbl, "B", "Rome")
        tbl.Index = 0
        ' The saved values of row 0 go back over row 0 even though Index is now 1, and Index stays
        ' 1; "changed" is undone.
        Assert.True(tbl.Data.SaveIndexedData())
        tbl(0) = "changed"
        tbl.Index = 1
        Assert.True(tbl.Data.RestoreIndexedData())
        Assert.Equal(1, tbl.Index)
        Assert.Equal("A,B", Column(tbl, 0))
    End Sub

    <Fact>
    Public Sub CopyFieldsSameNameMatchesNamesWithoutCase()
        Dim source As IdxMem = Make("NAME", "Age", "Extra")
        AddRow(source, "Ann", "42", "x")
        Dim target As IdxMem = Make("Name", "City", "age")
        AddRow(target, "", "Oslo", "")
        ' NAME matches Name and Age matches age without regard to case. City has no counterpart
        ' and keeps Oslo, and source's Extra is ignored.
        Assert.True(target.Data.CopyFieldsSameName(source))
        Assert.Equal("Ann", target(0))
        Assert.Equal("Oslo", target(1))
        Assert.Equal("42", target(2))
    End Sub

    <Fact>
    Public Sub CellsAreReadByFieldNameThroughTheReport()
        Dim tbl As IdxMem = Make("Name", "City")
        AddRow(tbl, "Ann", "Oslo")
        AddRow(tbl, "Bob", "Rome")
        ' A one-slot template bound to "city" reads field 1 despite the case difference, so
        ' GetString returns a cell by field name.
        tbl.Report.InitTemplate("[xxxx|", "city")
        tbl.Index = 0
        Assert.Equal("Oslo", tbl.Report.GetString())
        tbl.Index = 1
        Assert.Equal("Rome", tbl.Report.GetString())
    End Sub
End Class
