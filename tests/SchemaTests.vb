''' <summary>
''' Covers table definition. Field names go into Setup by position, and Setup.Close fixes the
''' layout; only after that do Add, cell access, SetFieldType and SetFieldStringFormat work. At
''' Close, names that differ only in case count as duplicates unless ReadOptions allows them.
''' Underscores in names follow escape rules when a template refers to them. Errors appear as
''' dialogs by default and are thrown as ApplicationException once DebugMode is off.
''' </summary>
Public Class SchemaTests
    <Fact>
    Public Sub DefineTableThenReadCellsByNumberAndCount()
        Dim tbl As New IdxMem
        tbl.Setup(0) = "Name"
        tbl.Setup(1) = "City"
        Assert.True(tbl.Setup.Close())
        Assert.True(tbl.Data.Add())
        ' Cells are written to the current row, which each Add moves to the new row.
        tbl(0) = "Ann" : tbl(1) = "Oslo"
        Assert.True(tbl.Data.Add())
        tbl(0) = "Bob"
        tbl.Index = 0
        Assert.Equal("Ann", tbl(0))
        Assert.Equal("Oslo", tbl(1))
        tbl.Index = 1
        Assert.Equal("Bob", tbl(0))
        Assert.Equal(2, tbl.Count)
    End Sub

    <Fact>
    Public Sub UnderscoresInFieldNamesFollowTheEscapeRules()
        Dim tbl As IdxMem = Make("Order_Date", "Order__Date", "_1")
        AddRow(tbl, "a", "b", "c")
        ' A single underscore in a field name is referenced as a space, a double one as a single
        ' underscore, and "_1" as "1".
        Assert.Equal("xxx", tbl.Report.InitTemplate("[x|[x|[x|", "Order Date, Order_Date, 1"))
        Assert.Equal("abc", tbl.Report.GetString())
    End Sub

    <Fact>
    Public Sub DuplicateFieldNamesAreRejectedUnlessAllowed()
        Dim tbl As New IdxMem
        tbl.Setup(0) = "Name"
        tbl.Setup(1) = "NAME"
        Using dialogs As New DialogCatcher
            ' Name and NAME count as duplicates, so Close reports them.
            tbl.Setup.Close()
            Assert.Contains("[771839215]", dialogs.AllText)
        End Using

        Dim allowed As New IdxMem
        ' AllowDuplicateFieldNames is set before Close so that the same pair passes without a
        ' dialog.
        allowed.DB.ReadOptions.AllowDuplicateFieldNames = True
        allowed.Setup(0) = "Name"
        allowed.Setup(1) = "NAME"
        Using dialogs As New DialogCatcher
            Assert.True(allowed.Setup.Close())
            Assert.Empty(dialogs.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub CloseTwiceAndAddingAfterCloseAreRejected()
        Dim tbl As IdxMem = Make("Name")
        Using dialogs As New DialogCatcher
            ' Make has already closed the table, so a second Close and then defining field 1 each
            ' raise a dialog, in that order.
            Assert.False(tbl.Setup.Close())
            tbl.Setup(1) = "City"
            Assert.Contains("[771839752]", dialogs.Texts(0))
            Assert.Contains("[771839596]", dialogs.Texts(1))
        End Using
        tbl.Debug.DebugMode = False
        ' With DebugMode off the same Close error is thrown, and its message is the bare tag.
        Dim thrown As ApplicationException = Assert.Throws(Of ApplicationException)(Function() tbl.Setup.Close())
        Assert.Equal("[771839752]", thrown.Message)
    End Sub

    <Fact>
    Public Sub FieldTypeAndDefaultReadBackAfterClose()
        Dim tbl As IdxMem = Make("Name", "Age")
        tbl.Setup.SetFieldType(1) = IdxMem.DataType.Numeric
        tbl.Setup.SetFieldStringFormat(0) = "none"
        Assert.Equal(IdxMem.DataType.Numeric, tbl.Setup.SetFieldType(1))
        Assert.Equal("none", tbl.Setup.SetFieldStringFormat(0))
        tbl.Data.Add()
        ' The default reads back through the same property and fills Name in a new row. The
        ' Numeric field starts empty.
        Assert.Equal("none", tbl(0))
        Assert.Equal("", tbl(1))
    End Sub

    <Fact>
    Public Sub FieldTypeAndDefaultRejectBadFieldsAndAnOpenTable()
        Dim open As New IdxMem
        open.Setup(0) = "Name"
        Dim tbl As IdxMem = Make("Name")
        Using dialogs As New DialogCatcher
            ' Each of these fails: setting a type before Close, field -1, and field 1 past the
            ' last field. Reading a default at -1 returns an empty string and also reports.
            open.Setup.SetFieldType(0) = IdxMem.DataType.Numeric
            tbl.Setup.SetFieldType(-1) = IdxMem.DataType.Numeric
            tbl.Setup.SetFieldStringFormat(1) = "x"
            Assert.Equal("", tbl.Setup.SetFieldStringFormat(-1))
            Assert.Contains("[771839889]", dialogs.Texts(0))
            Assert.Contains("[771871739]", dialogs.Texts(1))
            Assert.Contains("[771871592]1[771871387]1", dialogs.Texts(2))
            Assert.Contains("[771871739]", dialogs.Texts(3))
        End Using
    End Sub
End Class
