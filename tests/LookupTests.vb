''' <summary>
''' Exercises key lookups on an IdxMem table. Before Lookup or LookupMultiKey can move the current
''' row index to a matching row, the table must be sorted with Initialize, Add, SetLookup and Sort,
''' in that order. People builds a four-row table keyed on Name, with two Ann rows, so the tests can
''' step through duplicates. The tests show that matching ignores case by default, that a key can
''' come from a like-named field of another table, and that numeric keys compare by value. They also
''' show that SetLookup after a sort, or Lookup after a further Add, is rejected until the sort
''' sequence is rerun.
''' </summary>
Public Class LookupTests
    Private Shared Function People() As IdxMem
        Dim tbl As IdxMem = Make("Name", "City")
        AddRow(tbl, "Carl", "Rome")
        AddRow(tbl, "Ann", "Oslo")
        AddRow(tbl, "Bob", "Pisa")
        AddRow(tbl, "Ann", "Bonn")
        ' SetLookup sits between Add and Sort; calling it after Sort is refused, as the last test
        ' shows.
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        tbl.Sort.SetLookup()
        tbl.Sort.Sort()
        Return tbl
    End Function

    <Fact>
    Public Sub LookupMovesIndexToTheMatchingRow()
        Dim tbl As IdxMem = People()
        ' Matching ignores case by default, so "bob" finds the row whose Name is "Bob", and tbl(1)
        ' then reads that row's City.
        Assert.True(tbl.Lookup.Lookup("bob"))
        Assert.Equal("Pisa", tbl(1))
        Assert.False(tbl.Lookup.Lookup("Dan"))
        ' Turning on case sensitivity takes effect only after the whole Initialize, Add,
        ' SetLookup, Sort sequence is run again.
        tbl.Sort.CaseSensitive = True
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        tbl.Sort.SetLookup()
        tbl.Sort.Sort()
        Assert.False(tbl.Lookup.Lookup("bob"))
        Assert.True(tbl.Lookup.Lookup("Bob"))
    End Sub

    <Fact>
    Public Sub LookupTakesTheKeyFromTheSameNamedFieldOfAnotherTable()
        Dim tbl As IdxMem = People()
        ' The key field is "name" while tbl has "Name"; the lookup still uses the value "Carl"
        ' from order's current row.
        Dim order As IdxMem = Make("Item", "name")
        AddRow(order, "book", "Carl")
        Assert.True(tbl.Lookup.Lookup(order))
        Assert.Equal("Rome", tbl(1))
    End Sub

    <Fact>
    Public Sub LookupMultiKeyStepsThroughEachDuplicate()
        Dim tbl As IdxMem = People()
        Dim found As New List(Of String)
        ' Each True result moves the index to another Ann row, and the loop ends when none are
        ' left. The order of the two hits isn't asserted, so found is sorted before comparing.
        While tbl.Lookup.LookupMultiKey("Ann")
            found.Add(tbl(1))
        End While
        found.Sort()
        Assert.Equal("Bonn,Oslo", String.Join(",", found))
        ' Once the duplicates are used up, further calls return False until Lookup.Initialize
        ' restarts the walk.
        Assert.False(tbl.Lookup.LookupMultiKey("Ann"))
        tbl.Lookup.Initialize()
        Assert.True(tbl.Lookup.LookupMultiKey("Ann"))
        Dim key As IdxMem = Make("Name")
        AddRow(key, "Bob")
        tbl.Lookup.Initialize()
        Assert.True(tbl.Lookup.LookupMultiKey(key))
        Assert.Equal("Pisa", tbl(1))
        Assert.False(tbl.Lookup.LookupMultiKey(key))
    End Sub

    <Fact>
    Public Sub LookupOnANumericFieldUsesItsValue()
        Dim tbl As IdxMem = Make("Age")
        tbl.Setup.SetFieldType(0) = IdxMem.DataType.Numeric
        AddRow(tbl, "10")
        AddRow(tbl, "9")
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        tbl.Sort.SetLookup()
        tbl.Sort.Sort()
        ' With the field Numeric, "9" sorts before "10" by value, so the row added second sits at
        ' index 0 after the sort.
        Assert.True(tbl.Lookup.Lookup("9"))
        Assert.Equal(0, tbl.Index)
    End Sub

    <Fact>
    Public Sub SetLookupAfterASortAndLookupAfterAnAddAreRejected()
        Dim tbl As IdxMem = People()
        tbl.Debug.DebugMode = False
        Using dialogs As New DialogCatcher
            ' People has already sorted the table, so SetLookup here is refused with a dialog.
            Assert.False(tbl.Sort.SetLookup())
            Assert.Contains("[771881587]", dialogs.AllText)
        End Using
        AddRow(tbl, "Dan", "Oslo")
        ' Adding a row after the sort makes the lookup unusable. With DebugMode off the failure is
        ' thrown and also kept in Debug.Exception, until the sort sequence is rerun.
        Assert.Throws(Of ApplicationException)(Function() tbl.Lookup.Lookup("Ann"))
        Assert.Equal("[771881625]", tbl.Debug.Exception.Message)
        tbl.Sort.Initialize()
        tbl.Sort.Add(0)
        tbl.Sort.SetLookup()
        tbl.Sort.Sort()
        Assert.True(tbl.Lookup.Lookup("Dan"))
    End Sub
End Class
