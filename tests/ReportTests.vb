''' <summary>
''' Checks the report layer. InitTemplate parses a template in which bracket and pipe markers set
''' off field slots, binds the slots to the named fields and returns a printable preview of the
''' template. GetString then fills the slots from the current row. A separate one-field table takes
''' the report output: Open, the Write calls and Close fill it with XML text, one fragment per row,
''' which the test joins and parses. Misuse such as a bad field name, malformed markers, a double
''' Open, Close without Open, or writing at an index before SetIndex produces dialogs that the tests
''' read through DialogCatcher.
''' </summary>
Public Class ReportTests
    Private Shared Function Input() As IdxMem
        Dim tbl As IdxMem = Make("Name", "Amount")
        AddRow(tbl, "Alexander", "12345")
        AddRow(tbl, "Al & Co", "42")
        Return tbl
    End Function

    <Fact>
    Public Sub InitTemplateAndGetStringLayOutTheCurrentRow()
        Dim tbl As IdxMem = Input()
        ' "[xxxxx|" is a five-wide slot and "|xxxx]" a four-wide one; the text between them stays,
        ' and the markers are dropped from the returned preview.
        Assert.Equal("Name xxxxx  Sum xxxx", tbl.Report.InitTemplate("Name [xxxxx|  Sum |xxxx]", "Name, Amount"))
        tbl.Index = 0
        ' Literal text prints as spaces here. The name slot keeps the first five characters,
        ' "Alexa", and the Amount slot shows " 345", four wide after the six spaces of "  Sum ".
        Assert.Equal("     Alexa" & New String(" "c, 7) & "345", tbl.Report.GetString())
        tbl.Index = 1
        ' "Al & Co" is cut to "Al & ", trailing space included, and "42" is right-aligned to "
        ' 42" in the four-wide slot.
        Assert.Equal("     Al &" & New String(" "c, 9) & "42", tbl.Report.GetString())
    End Sub

    <Fact>
    Public Sub InitTemplateRejectsBadFieldsAndMarkers()
        Dim tbl As IdxMem = Input()
        Using dialogs As New DialogCatcher
            ' Each rejected template returns an empty string and raises one dialog. In call order
            ' the causes are: an unknown field, two slots for one field, an empty template, a
            ' close marker with no open one, and two malformed marker forms.
            Assert.Equal("", tbl.Report.InitTemplate("[xx|", "City"))
            Assert.Equal("", tbl.Report.InitTemplate("[xx|[xx|", "Name"))
            Assert.Equal("", tbl.Report.InitTemplate("", "Name"))
            Assert.Equal("", tbl.Report.InitTemplate("xx]", "Name"))
            Assert.Equal("", tbl.Report.InitTemplate("|x[x]", "Name"))
            Assert.Equal("", tbl.Report.InitTemplate("[x]", "Name"))
            ' Only the first line of each dialog is compared, split at CR or LF; some lines carry
            ' the counts involved.
            Assert.Equal(New String() {"[771861222]City[771861011]", "[771861334]2[771861182]1[771874794]", "[771859810]",
                                       "[771861278]", "[771859699]3", "[771861448]"},
                         dialogs.Texts.Select(Function(text) text.Split(ControlChars.Cr, ControlChars.Lf)(0)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ReportTableHoldsOneXmlLinePerWrite()
        Dim source As IdxMem = Input()
        source.Report.InitTemplate("[xxxxx||xxxx]", "Name, Amount")
        source.Index = 1
        ' Open refuses a two-field table, as the next test shows, so the output table has a single
        ' field.
        Dim report As IdxMem = Make("Line")
        Assert.True(report.Report.Open())
        ' Markup characters in the text are written as entities. Lines get size 10 unless
        ' SetFontSize has changed it.
        Assert.True(report.Report.WriteData("Total <all> ""x"" 'y'"))
        report.Report.SetFontSize = IdxMem.Report_FontSize.F12Bold
        ' Writes source's current row through its template; at index 1 that gives "Al &   42".
        Assert.True(report.Report.WriteInputTable(source))
        ' SetIndex marks a position for the at-index writes below. "after" and "later" end up
        ' absent from the lines asserted at the end.
        Assert.True(report.Report.SetIndex())
        Assert.True(report.Report.WriteData("after"))
        Assert.True(report.Report.WriteData("later"))
        source.Index = 0
        Assert.True(report.Report.WriteInputAtIndex(source))
        Assert.True(report.Report.rptWriteDataAtIndex("first", 4))
        Assert.True(report.Report.WriteInputAtIndex(source, 5))
        Assert.True(report.Report.Close())

        ' Row 1 holds the first written line. Joined, all rows parse as one XML document with a
        ' report root.
        report.Index = 1
        Assert.Equal("<line size=""10"">Total &lt;all&gt; &quot;x&quot; &apos;y&apos;</line>", report(0))
        Dim rows As New List(Of String)
        For i As Integer = 0 To report.Count - 1
            report.Index = i
            rows.Add(report(0))
        Next
        Dim document As New Xml.XmlDocument
        document.LoadXml(String.Join("", rows))
        Dim lines As Xml.XmlNodeList = document.SelectNodes("/report/line")
        Assert.Equal(New String() {"Total <all> ""x"" 'y'", "Al &   42", "Alexa 345", "first", "Alexa 345"},
                     lines.Cast(Of Xml.XmlNode).Select(Function(line) line.InnerText).ToArray())
        ' The F12Bold setting shows on the second line as size 12 and bold true.
        Assert.Equal("12", lines(1).Attributes("size").Value)
        Assert.Equal("true", lines(1).Attributes("bold").Value)
    End Sub

    <Fact>
    Public Sub ReportOpenCloseAndReservedRowsAreChecked()
        Dim source As IdxMem = Input()
        Dim wide As IdxMem = Input()
        Dim report As IdxMem = Make("Line")
        Using dialogs As New DialogCatcher
            ' wide has two fields, so Open fails. Close on a report that was never opened fails
            ' too.
            Assert.False(wide.Report.Open())
            Assert.False(report.Report.Close())
            Assert.True(report.Report.Open())
            ' A second Open is refused, as are at-index writes before SetIndex. Only the one
            ' successful Open leaves a row, so Count is 1.
            Assert.False(report.Report.Open())
            Assert.False(report.Report.WriteInputAtIndex(source))
            Assert.False(report.Report.rptWriteDataAtIndex("x"))
            Assert.Equal(1, report.Count)
            Assert.Equal(New String() {"[771860271]", "[771860140]", "[771860323]", "[771858663]", "[771858544]"},
                         dialogs.Texts.Select(Function(text) text.Split(ControlChars.Cr, ControlChars.Lf)(0)).ToArray())
        End Using
    End Sub
End Class
