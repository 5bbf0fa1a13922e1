''' <summary>
''' Runs the list view binding against a real ListView placed on a shown form. People builds three
''' rows: a text field and a Double field, with "Ann" and "ann" differing only by case. Shown hands
''' a UserListView to SetListView, and most tests then call Load and read cells back through Cells.
''' Load adds a trailing index column that holds each row's record position. FindRowIndex maps that
''' index column back to stored rows, and LoadRecordsFromListView drops it when it reads the bound
''' view. Message boxes are collected with DialogCatcher and checked by their bracketed ids.
''' </summary>
Public Class ListViewTests
    ''' <summary>
    ''' A list view whose column events a test can raise as a user's resize or click would.
    ''' </summary>
    Private Class UserListView
        Inherits ListView
        ''' <summary>
        ''' The handler's changes to Cancel and NewWidth are left on the returned args, so tests can
        ''' read what it decided.
        ''' </summary>
        Public Function Resize(ByVal column As Integer, ByVal width As Integer) As ColumnWidthChangingEventArgs
            Dim e As New ColumnWidthChangingEventArgs(column, width)
            OnColumnWidthChanging(e)
            Return e
        End Function
        Public Sub Click(ByVal column As Integer)
            OnColumnClick(New ColumnClickEventArgs(column))
        End Sub
    End Class

    Private Shared Function People() As IdxMem
        Dim tbl As IdxMem = Make("Name", "Price")
        tbl.Setup.SetFieldType(1) = IdxMem.DataType.Double_
        AddRow(tbl, "Ann", "10")
        AddRow(tbl, "Bob", "9")
        AddRow(tbl, "ann", "2.5")
        Return tbl
    End Function

    Private Shared Function Shown(ByVal tbl As IdxMem) As UserListView
        Dim form As New Form
        ' MultiSelect lets SelectingAndReadingTheSelection select two rows at once.
        Dim view As New UserListView With {.MultiSelect = True}
        form.Controls.Add(view)
        form.Show()
        tbl.ListView.SetListView(view)
        Return view
    End Function

    Private Shared Function Cells(ByVal view As ListView, ByVal column As Integer) As String
        Return String.Join(",", view.Items.Cast(Of ListViewItem).Select(Function(item) item.SubItems(column).Text))
    End Function

    <Fact>
    Public Sub LoadShowsEveryRowWithHeadersFormatsAndTheIndexColumn()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Setup.ColAlias(0) = "Who"
        ' A per-field display format: with "0.00", the values 10, 9 and 2.5 show as 10.00, 9.00
        ' and 2.50.
        tbl.ListView.Setup(1) = "0.00"
        Assert.Equal("0.00", tbl.ListView.Setup(1))
        tbl.ListView.Load()
        Assert.Equal(3, view.Columns.Count)
        Assert.Equal("Who", view.Columns(0).Text)
        Assert.Equal("Price", view.Columns(1).Text)
        Assert.Equal("Ann,Bob,ann", Cells(view, 0))
        Assert.Equal("10.00,9.00,2.50", Cells(view, 1))
        ' The third column is the index column. It holds record positions 0, 1 and 2 and has width
        ' 0.
        Assert.Equal("0,1,2", Cells(view, 2))
        Assert.Equal(0, view.Columns(2).Width)
        Assert.Equal(3, tbl.ListView.Count)
    End Sub

    <Fact>
    Public Sub LoadUsingKeyMaxRecordsAndSkipFieldIsBlankLimitTheRows()
        Dim tbl As IdxMem = People()
        AddRow(tbl, "Dan", "")
        Dim view As UserListView = Shown(tbl)
        ' LoadUsingKey shows only the exact match, so "ann" is left out and the index column reads
        ' "0".
        tbl.ListView.LoadUsingKey(0, "Ann")
        Assert.Equal("0", Cells(view, 2))
        tbl.ListView.Setup.MaxRecords = 2
        tbl.ListView.Load()
        Assert.Equal("Ann,Bob", Cells(view, 0))
        ' The added row's Price field (field 1) is blank, so it is left out here.
        tbl.ListView.Setup.SkipFieldIsBlank = 1
        tbl.ListView.Load()
        Assert.Equal("Ann,Bob,ann", Cells(view, 0))
    End Sub

    <Fact>
    Public Sub ColumnWidthsAndForbidResize()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Setup.DefaultWidth = 100
        tbl.ListView.Setup.SetColumnWidth(1) = 60
        tbl.ListView.Load()
        Assert.Equal(100, view.Columns(0).Width)
        Assert.Equal(60, view.Columns(1).Width)
        ' Without ForbidResize a resize goes through. With it set, the resize is cancelled and
        ' NewWidth goes back to the set width of 60. The index column stays at 0 whatever is
        ' asked.
        Assert.False(view.Resize(0, 150).Cancel)
        tbl.ListView.Setup.ForbidResize = True
        Dim resize As ColumnWidthChangingEventArgs = view.Resize(1, 150)
        Assert.True(resize.Cancel)
        Assert.Equal(60, resize.NewWidth)
        Assert.Equal(0, view.Resize(2, 40).NewWidth)
        Using dialogs As New DialogCatcher
            ' Setting a width on the index column shows a message whose id is followed by the
            ' column number, 2.
            tbl.ListView.Setup.SetColumnWidth(2) = 10
            Assert.Contains("[771880013]2", dialogs.AllText)
        End Using
        ' The flag is clear again after the handlers above have run.
        Assert.False(tbl.ListView.idxMemHandlingEvent)
    End Sub

    <Fact>
    Public Sub ClearAndSyncBetweenTableAndListView()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.SyncToListView()
        Assert.Equal(3, view.Items.Count)
        ' This empties only the view; the table still has three records.
        tbl.ListView.ClearListViewOnly()
        Assert.Equal(0, view.Items.Count)
        Assert.Equal(3, tbl.Count)
        tbl.ListView.Load()

        Dim other As New ListView
        other.Items.Add("Eve").SubItems.Add("1")
        ' This view is not the bound one, so LoadRecordsFromListView keeps every cell and gives
        ' one record, "Eve". Without an argument, the bound view is read and its index cell is
        ' dropped, which gives three records again.
        Assert.Equal(1, tbl.ListView.SyncFromListView(other))
        Assert.Equal("Eve", Column(tbl, 0))
        Assert.Equal(3, tbl.ListView.SyncFromListView())
        Assert.Equal("Ann,Bob,ann", Column(tbl, 0))
        Using dialogs As New DialogCatcher
            tbl.ListView.Load()
            Assert.Empty(dialogs.Texts)
        End Using
        Assert.Equal("Ann,Bob,ann", Cells(view, 0))
        Assert.Equal("0,1,2", Cells(view, 2))

        ' Unlike ClearListViewOnly, this empties the table as well as the view.
        tbl.ListView.ClearListView()
        Assert.Equal(0, view.Items.Count)
        Assert.Equal(0, tbl.Count)
        tbl.Data.Clear()
        Assert.Equal(0, tbl.Count)
    End Sub

    <Fact>
    Public Sub AddDeleteAndUpdateOneItem()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Load()
        AddRow(tbl, "Dan", "7")
        Assert.True(tbl.ListView.AddFromidxMem())
        Assert.Equal("Ann,Bob,ann,Dan", Cells(view, 0))
        ' An appended item's index cell holds its record position, 3.
        Assert.Equal("3", view.Items(3).SubItems(2).Text)
        tbl.Index = 1
        tbl(0) = "Robert"
        Assert.True(tbl.ListView.UpdateItemAtIndex())
        Assert.Equal("Ann,Robert,ann,Dan", Cells(view, 0))
        ' The item is removed from the view only: the table still has 4 records. Record 3 can
        ' still be updated after this, although the view now has only three rows.
        Assert.True(tbl.ListView.DeleteItemAtIndex())
        Assert.Equal("Ann,ann,Dan", Cells(view, 0))
        Assert.Equal(4, tbl.Count)
        tbl.Index = 3
        tbl(1) = "40"
        Assert.True(tbl.ListView.UpdateItemAtIndex())
        AddRow(tbl, "Eve", "1")
        ' With Eve added to the table but not to the view, both calls return False and the view
        ' stays as it was.
        Assert.False(tbl.ListView.UpdateItemAtIndex())
        Assert.False(tbl.ListView.DeleteItemAtIndex())
        Assert.Equal("Ann,ann,Dan", Cells(view, 0))
    End Sub

    <Fact>
    Public Sub FindIndexAndFindListViewIndex()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Load()
        Assert.Equal(1, tbl.ListView.FindIndex(0, "Bob", False))
        ' For "ann" the exact cell check rejects "Ann", so the search goes on to view row 2. For
        ' "ANN" both exact checks fail, and then the upper-cased pass stops at row 0 before it
        ' reaches row 2. Without IgnoreCase, "ANN" gives -1.
        Assert.Equal(2, tbl.ListView.FindListViewIndex(0, "ann", False))
        Assert.Equal(0, tbl.ListView.FindListViewIndex(0, "ANN", True))
        Assert.Equal(-1, tbl.ListView.FindListViewIndex(0, "ANN", False))
        Assert.Equal(-1, tbl.ListView.FindIndex(0, "Zed", True))
        ' This overload finds "bob" in row 1, so it matches whatever the case.
        Assert.Equal(1, tbl.ListView.FindListViewIndex(view, 0, "bob"))
    End Sub

    <Fact>
    Public Sub SelectingAndReadingTheSelection()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Load()
        tbl.Index = 1
        Assert.Same(view.Items(1), tbl.ListView.SetSelectionAtIndex(IdxMem.Selection_Type.Single_Selection))
        Assert.Equal("Bob", tbl.ListView.GetSelectedField(0))
        Assert.Equal(1, tbl.ListView.GetSelectedPosition())
        ' Selecting by view position also moves tbl.Index. Position 3 is past the last row, so the
        ' result is -1 and no single row's text can be read.
        Assert.Equal(2, tbl.ListView.SetSelectionAtListViewIndex(2))
        Assert.Equal(2, tbl.Index)
        Assert.Equal(-1, tbl.ListView.SetSelectionAtListViewIndex(3))
        Assert.Equal("", tbl.ListView.GetSelectedField(0))
        tbl.ListView.Load()
        view.Items(0).Selected = True
        view.Items(2).Selected = True
        ' In multiple-selection mode each call returns the next selected record, 0 and then 2, and
        ' -1 when none are left.
        Assert.Equal(0, tbl.ListView.GetSelectedIndexes(IdxMem.Selection_Type.Multiple_Selection))
        Assert.Equal(2, tbl.ListView.GetSelectedIndexes(IdxMem.Selection_Type.Multiple_Selection))
        Assert.Equal(-1, tbl.ListView.GetSelectedIndexes(IdxMem.Selection_Type.Multiple_Selection))
        Assert.True(tbl.ListView.ClearSelection())
        Assert.Equal(0, view.SelectedItems.Count)
        Assert.Equal(-1, tbl.ListView.GetSelectedPosition())
    End Sub

    <Fact>
    Public Sub ItemsAtTheCurrentIndexAndChecks()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        view.CheckBoxes = True
        Dim menu As New ContextMenuStrip
        tbl.ListView.ContextMenu = menu
        ' The context menu is turned off when a load shows no rows and turned back on by a load
        ' that shows rows.
        tbl.ListView.LoadUsingKey(0, "Nobody")
        Assert.False(menu.Enabled)
        tbl.ListView.Load()
        Assert.True(menu.Enabled)
        Assert.Same(menu, tbl.ListView.ContextMenu)
        Assert.True(menu.Enabled)
        tbl.Index = 2
        Assert.Same(view.Items(2), tbl.ListView.GetItemAtIndex())
        Assert.Same(view.Items(2), tbl.ListView.GetItemAtIndexSyncronized())
        Assert.True(tbl.ListView.CheckExists())
        ' View row 1 becomes the current record. Row 5 does not exist and gives -1.
        Assert.Equal(1, tbl.ListView.GetIndex(1))
        Assert.Equal(1, tbl.Index)
        Assert.Equal(-1, tbl.ListView.GetIndex(5))
        ' The default property sets and reads the check box of a view row.
        tbl.ListView(1) = True
        Assert.True(view.Items(1).Checked)
        Assert.True(tbl.ListView(1))
        Assert.False(tbl.ListView(0))
    End Sub

    <Fact>
    Public Sub ColumnClickSortsByTypeAndToggles()
        Dim tbl As IdxMem = People()
        Dim view As UserListView = Shown(tbl)
        tbl.ListView.Load()
        ' The sort follows the field type: Double sorts by number, and a second click on the same
        ' column reverses the order. On the text column "Bob" comes last going up and first going
        ' down.
        view.Click(1)
        Assert.Equal("2.5,9,10", Cells(view, 1))
        view.Click(1)
        Assert.Equal("10,9,2.5", Cells(view, 1))
        view.Click(0)
        Assert.Equal("Bob", Cells(view, 0).Split(","c)(2))
        view.Click(0)
        Assert.Equal("Bob", Cells(view, 0).Split(","c)(0))

        Dim counts As IdxMem = Make("Count")
        counts.Setup.SetFieldType(0) = IdxMem.DataType.Numeric
        AddRow(counts, "10")
        AddRow(counts, "")
        ' Twenty digits is beyond the Int64 range, yet the click shows no message. The blank sorts
        ' first and this value sorts last.
        AddRow(counts, "99999999999999999999")
        AddRow(counts, "9")
        Dim countView As UserListView = Shown(counts)
        counts.ListView.Load()
        Using dialogs As New DialogCatcher
            countView.Click(0)
            Assert.Empty(dialogs.Texts)
        End Using
        Assert.Equal(",9,10,99999999999999999999", Cells(countView, 0))
    End Sub

    <Fact>
    Public Sub BooleanFieldsShowTheirFormat()
        Dim tbl As IdxMem = Make("Paid")
        tbl.Setup.SetFieldType(0) = IdxMem.DataType.Boolean_
        AddRow(tbl, "True")
        Dim view As UserListView = Shown(tbl)
        ' With a "Yes/No" format, True is shown as "Yes".
        tbl.ListView.Setup(0) = "Yes/No"
        Using dialogs As New DialogCatcher
            tbl.ListView.Load()
            Assert.Empty(dialogs.Texts)
        End Using
        Assert.Equal("Yes", Cells(view, 0))
    End Sub

    <Fact>
    Public Sub LoadMovesTheProgressBarToItsEndAndClearsReset()
        Dim tbl As IdxMem = People()
        Shown(tbl)
        Dim form As New Form
        Dim bar As New ProgressBar
        Dim label As New Label
        Dim box As New GroupBox With {.Text = "Loading"}
        form.Controls.AddRange(New Control() {bar, label, box})
        tbl.Progress.ProgressForm = form
        tbl.Progress.ProgressBar = bar
        tbl.Progress.ProgressLabel = label
        tbl.Progress.ProgressGroupBox = box
        tbl.ListView.Load()
        Assert.True(bar.Value > 0)
        ' After Load the bar is at its Maximum. Each Clear call then resets its own control.
        Assert.Equal(bar.Maximum, bar.Value)
        Assert.NotEqual("", label.Text)
        tbl.Progress.ClearProgressBar()
        tbl.Progress.ClearProgressLabel()
        tbl.Progress.ClearProgressGroupBox()
        Assert.Equal(0, bar.Value)
        Assert.Equal("", label.Text)
        Assert.Equal("", box.Text)
    End Sub

    <Fact>
    Public Sub CallsBeforeSetListViewOrCloseAreReported()
        Dim tbl As IdxMem = People()
        Dim open As New IdxMem
        open.Setup(0) = "Name"
        Shown(open)
        Using dialogs As New DialogCatcher
            ' tbl was never given a view, so Load and Count return -1 with a message.
            Assert.Equal(-1, tbl.ListView.Load())
            Assert.Equal(-1, tbl.ListView.Count)
            Assert.Contains("[771880822]", dialogs.Texts(0))
            ' Earlier calls may each show a message, so the next message is found after the ones
            ' already collected.
            Dim shownBefore As Integer = dialogs.Texts.Count
            ' This table has a view, but Setup.Close was never called on it, so Load gives a
            ' different message.
            Assert.Equal(-1, open.ListView.Load())
            Assert.Contains("[771880660]", dialogs.Texts(shownBefore))
        End Using
    End Sub
End Class
