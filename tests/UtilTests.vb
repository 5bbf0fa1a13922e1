''' <summary>
''' Covers IdxMem helpers: padding and quote stripping in Util, and the translation of database
''' field names into the underscore escapes that templates expect. It also covers the file, path and
''' connection properties of DB, how DBFormat drives WriteOptions.Contains, and the per-field
''' Boolean flags in ReadOptions. The last test shows how DebugMode decides between a dialog and a
''' thrown ApplicationException.
''' </summary>
Public Class UtilTests
    <Fact>
    Public Sub PadStringPadsCutsAndRejectsOver99()
        Dim tbl As New IdxMem
        ' Short text is padded with spaces and long text is cut to the given length. A length
        ' above 99 raises a dialog.
        Assert.Equal("ab   ", tbl.Util.PadString("ab", 5))
        Assert.Equal("abc", tbl.Util.PadString("abcdef", 3))
        Using dialogs As New DialogCatcher
            tbl.Util.PadString("ab", 100)
            Assert.Contains("[771841899]", dialogs.AllText)
        End Using
    End Sub

    <Fact>
    Public Sub QuotesAndFieldNameFormat()
        Dim tbl As New IdxMem
        ' A matching pair of single or double quotes is removed; a lone trailing quote is kept.
        Assert.Equal("abc", tbl.Util.RemoveSingleQuotes("'abc'"))
        Assert.Equal("abc", tbl.Util.RemoveSingleQuotes("""abc"""))
        Assert.Equal("abc'", tbl.Util.RemoveSingleQuotes("abc'"))
        Assert.Equal("Name", tbl.Util.TranslateDBFieldToIdxMemFormat("Name"))
        ' Each underscore becomes three. The stored name Order___1 is then found by the template
        ' name "Order_1", as the database spells it.
        Assert.Equal("Order___1", tbl.Util.TranslateDBFieldToIdxMemFormat("Order_1"))
        tbl.Setup(0) = tbl.Util.TranslateDBFieldToIdxMemFormat("Order_1")
        tbl.Setup.Close()
        AddRow(tbl, "v")
        tbl.Report.InitTemplate("[x|", "Order_1")
        Assert.Equal("v", tbl.Report.GetString())
    End Sub

    <Fact>
    Public Sub DecryptItTurnsTokensIntoCharacters()
        Assert.Equal("AB", New IdxMem().Debug.DecryptIt("550,560"))
    End Sub

    <Fact>
    Public Sub DatabaseLocationAndFormat()
        Dim tbl As New IdxMem
        ' A full path is split: FileName keeps the file part and PathName the folder. Setting a
        ' JET connection string clears both.
        tbl.DB.FileName = "/tmp/data/out.tab"
        Assert.Equal("out.tab", tbl.DB.FileName)
        Assert.Equal("/tmp/data", tbl.DB.PathName)
        tbl.DB.JETConnectionString = "Server=localhost"
        Assert.Equal("", tbl.DB.FileName)
        Assert.Equal("", tbl.DB.PathName)
        ' WriteOptions.Contains is False for JET and True for TAB.
        tbl.DB.DBFormat = IdxMem.dbFormat.JET
        Assert.False(tbl.DB.WriteOptions.Contains)
        tbl.DB.DBFormat = IdxMem.dbFormat.TAB
        Assert.True(tbl.DB.WriteOptions.Contains)
    End Sub

    <Fact>
    Public Sub ReadOptionsKeepSkipBlankFlagsPerField()
        Dim tbl As IdxMem = Make("Name", "City")
        ' The flags are indexed by field number. Field 2 doesn't exist in this two-field table,
        ' and the dialog text includes the number.
        tbl.DB.ReadOptions(1) = True
        Assert.True(tbl.DB.ReadOptions(1))
        Assert.False(tbl.DB.ReadOptions(0))
        tbl.DB.ReadOptions(1) = False
        Assert.False(tbl.DB.ReadOptions(1))
        Using dialogs As New DialogCatcher
            tbl.DB.ReadOptions(2) = True
            Assert.Contains("[771881972]2[771871387]2", dialogs.AllText)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsThrowWithDebugModeOffAndShowWithItOn()
        Dim tbl As IdxMem = Make("Name")
        tbl.Debug.DebugMode = False
        ' With DebugMode off, Lookup on a table that never had a lookup sort throws, and the
        ' exception stays in Debug.Exception. With DebugMode on, the same call returns False and
        ' shows the message.
        Dim thrown As ApplicationException = Assert.Throws(Of ApplicationException)(Function() tbl.Lookup.Lookup("x"))
        Assert.Equal("[771881395]", thrown.Message)
        Assert.Equal("[771881395]", tbl.Debug.Exception.Message)
        tbl.Debug.DebugMode = True
        Using dialogs As New DialogCatcher
            Assert.False(tbl.Lookup.Lookup("x"))
            Assert.Contains("[771881395]", dialogs.AllText)
        End Using
    End Sub
End Class
