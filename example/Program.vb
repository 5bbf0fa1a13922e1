''' <summary>
''' A short tour of IdxMem: a table of people is filled, sorted by age, searched, shown in a
''' ListView on a form that closes by itself, and written out as a line report.
''' </summary>
Module Program
    Sub Main()
        Dim people As New IdxMem
        people.Setup(0) = "Name"
        people.Setup(1) = "City"
        people.Setup(2) = "Age"
        people.Setup.Close()
        people.Setup.SetFieldType(2) = IdxMem.DataType.Numeric
        For Each person As String() In {New String() {"Carl", "Rome", "35"}, New String() {"Ann", "Oslo", "9"},
                                        New String() {"Bob", "Pisa", "100"}, New String() {"Dora", "Bonn", "42"}}
            ' Data.Add appends a blank row and makes it the current row, so the field writes below
            ' fill that new row.
            people.Data.Add()
            For field As Integer = 0 To 2
                people(field) = person(field)
            Next
        Next
        Console.WriteLine("Added " & people.Count & " people.")

        people.Sort.Initialize()
        people.Sort.Add(2)
        people.Sort.SetLookup()
        people.Sort.Sort()
        Console.Write("Sorted by age:")
        For row As Integer = 0 To people.Count - 1
            ' Setting Index picks the row that people(0) and people(2) read.
            people.Index = row
            Console.Write(" " & people(0) & " (" & people(2) & ")")
        Next
        Console.WriteLine()
        If people.Lookup.Lookup("42") Then Console.WriteLine("Age 42 is " & people(0) & " from " & people(1) & ".")

        Dim form As New Form With {.Text = "idxMemObj example", .Width = 400, .Height = 200}
        Dim view As New ListView With {.Dock = DockStyle.Fill}
        form.Controls.Add(view)
        people.ListView.SetListView(view)
        people.ListView.Setup.ColAlias(2) = "Age (years)"
        people.ListView.Load()
        Console.WriteLine("The list view shows " & view.Items.Count & " rows under " & view.Columns(2).Text & ".")
        ' Application.Run blocks until the form closes, so this timer is what lets Main carry on
        ' to the report.
        Dim closer As New Timer With {.Interval = 1000}
        AddHandler closer.Tick, Sub() form.Close()
        ' The timer starts only once the form is on screen, so the form stays visible for about
        ' one second.
        AddHandler form.Shown, Sub() closer.Start()
        Application.Run(form)

        Dim report As New IdxMem
        report.Setup(0) = "Line"
        report.Setup.Close()
        ' The template is set on people, the table passed to WriteInputTable below, while the
        ' report lines are written into the report table.
        people.Report.InitTemplate("[xxxxxx|[xxxxxx||xxxx]", "Name, City, Age")
        report.Report.Open()
        report.Report.WriteData("People & places")
        For row As Integer = 0 To people.Count - 1
            ' Each people row is made current before it is handed to the report.
            people.Index = row
            report.Report.WriteInputTable(people)
        Next
        report.Report.Close()
        Console.WriteLine("Report:")
        For row As Integer = 0 To report.Count - 1
            ' Each report line is made current in turn so that report(0) reads its text.
            report.Index = row
            Console.WriteLine(report(0))
        Next
    End Sub
End Module
