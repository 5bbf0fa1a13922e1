Imports MySql.Data.MySqlClient

''' <summary>
''' Each test starts from People or Make, so the tests share no table state, but they all use the
''' one MySQL database named by ConnectionString.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' The test database's connection string: IDXMEM_MYSQL, which scripts/test.sh points at the
    ''' MariaDB that it starts on this machine.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String =
        If(Environment.GetEnvironmentVariable("IDXMEM_MYSQL"), "Server=localhost;Database=idxmem_test;Uid=idxmem;Pwd=idxmem;SslMode=None")

    ''' <summary>
    ''' A new connection is opened for each statement. Fields in a row are joined with "|" and rows
    ''' with ",", so one string comparison checks a whole table. The seeded table reads
    ''' "1|Ann|Oslo,2|Bob|Rome", and statements that return no rows give "".
    ''' </summary>
    Private Shared Function Query(ByVal sql As String) As String
        Dim rows As New List(Of String)
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            Using reader As MySqlDataReader = New MySqlCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    rows.Add(If(reader.FieldCount > 0, String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i).ToString())), ""))
                End While
            End Using
        End Using
        Return String.Join(",", rows)
    End Function

    ''' <summary>
    ''' The table is rebuilt with ids 1 and 2. The in-memory copy gets three rows, and the third
    ''' repeats the first row's key, so a test can see how a write by key affects every row with
    ''' that key.
    ''' </summary>
    Private Shared Function People() As IdxMem
        Query("DROP TABLE IF EXISTS people")
        Query("CREATE TABLE people (id INT PRIMARY KEY, name VARCHAR(50), city VARCHAR(50))")
        Query("INSERT INTO people VALUES (1, 'Ann', 'Oslo'), (2, 'Bob', 'Rome')")
        Dim tbl As New IdxMem
        tbl.DB.DBFormat = IdxMem.dbFormat.MYSQL
        tbl.DB.JETConnectionString = ConnectionString
        tbl.DB.TableName = "people"
        tbl.Setup(0) = "id"
        tbl.Setup(1) = "name"
        tbl.Setup(2) = "city"
        ' A MYSQL table reaches the server here: the test below expects Close to return False and
        ' store a MySqlException when the password is wrong.
        tbl.Setup.Close()
        AddRow(tbl, "1", "Ann", "Oslo")
        AddRow(tbl, "2", "Bob", "Rome")
        AddRow(tbl, "1", "Ann", "Oslo")
        Return tbl
    End Function

    <Fact>
    Public Sub CheckConnectionConnectsToMySqlAndReportsAWrongPassword()
        Dim tbl As IdxMem = People()
        Assert.True(tbl.Setup.CheckConnection())
        ' Adding a second Pwd key makes the login fail. The failure comes back as False and the
        ' driver's exception is kept, not thrown. TAB format then passes because it needs no
        ' server.
        tbl.DB.JETConnectionString = ConnectionString & ";Pwd=wrong"
        Assert.False(tbl.Setup.CheckConnection())
        Assert.IsType(Of MySqlException)(tbl.Debug.Exception)
        tbl.DB.DBFormat = IdxMem.dbFormat.TAB
        Assert.True(tbl.Setup.CheckConnection())

        Dim unreachable As New IdxMem
        unreachable.DB.DBFormat = IdxMem.dbFormat.MYSQL
        unreachable.DB.JETConnectionString = ConnectionString & ";Pwd=wrong"
        unreachable.Setup(0) = "id"
        Assert.False(unreachable.Setup.Close())
        Assert.IsType(Of MySqlException)(unreachable.Debug.Exception)
    End Sub

    <Fact>
    Public Sub JetAndMdbConnectOnlyWhenTheFileExists()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "idxmem-test.mdb")
        ' JET takes the file from the connection string and MDB takes it from FileName, and both
        ' must fail while the file is missing.
        IO.File.Delete(file)
        Dim tbl As IdxMem = Make("Name")
        tbl.DB.DBFormat = IdxMem.dbFormat.JET
        tbl.DB.JETConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file
        Assert.False(tbl.Setup.CheckConnection())
        tbl.DB.DBFormat = IdxMem.dbFormat.MDB
        tbl.DB.FileName = file
        Assert.False(tbl.Setup.CheckConnection())
        ' OleDbConnection.Open only checks that the Data Source file exists, so an empty file is
        ' enough.
        IO.File.WriteAllText(file, "")
        Assert.True(tbl.Setup.CheckConnection())
        tbl.DB.DBFormat = IdxMem.dbFormat.JET
        tbl.DB.JETConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file
        Assert.True(tbl.Setup.CheckConnection())
    End Sub

    <Fact>
    Public Sub UpdateWritesTheCurrentRowByKey()
        Dim tbl As IdxMem = People()
        Assert.True(tbl.Update.AddUpdateKey(0))
        tbl.Index = 2
        ' The value has an apostrophe and double quotes, and the assertion shows it reaches the
        ' database unchanged. Memory row 2 has key 1, so the write goes to id 1.
        tbl(2) = "O'Hare ""city"""
        Assert.Equal(0, tbl.Update.Update())
        Assert.Equal("1|Ann|O'Hare ""city"",2|Bob|Rome", Query("SELECT * FROM people ORDER BY id"))
        ' Row 0 changes as well, because it shares key 1 with the row that was written.
        Assert.Equal("O'Hare ""city"",Rome,O'Hare ""city""", Column(tbl, 2))

        tbl.Index = 1
        tbl(1) = "Robert"
        Assert.Equal(1, tbl.Update.UpdateAtIndex())
        Assert.Equal("Robert", Query("SELECT name FROM people WHERE id = 2"))
    End Sub

    <Fact>
    Public Sub UpdateGivesMinusOneWithoutAMatchingRowKeyOrDatabase()
        Dim tbl As IdxMem = People()
        tbl.Update.AddUpdateKey(0)
        ' No database row has key 9, so Update gives -1 and inserts nothing. After ResetUpdateKeys
        ' there is no key, so row 0 also gives -1.
        AddRow(tbl, "9", "Dan", "Pisa")
        Assert.Equal(-1, tbl.Update.Update())
        Assert.True(tbl.Update.ResetUpdateKeys())
        tbl.Index = 0
        Assert.Equal(-1, tbl.Update.Update())
        Assert.Equal("", Query("SELECT id FROM people WHERE city = 'Pisa'"))

        Dim file As IdxMem = Make("Name")
        file.DB.DBFormat = IdxMem.dbFormat.TAB
        AddRow(file, "x")
        file.Update.AddUpdateKey(0)
        Using dialogs As New DialogCatcher
            Assert.Equal(-1, file.Update.Update())
            Assert.False(file.Update.AddUpdateKey(1))
            ' Messages are matched by their bracketed id, which ResourceStrings.GetString returns
            ' when no resource exists. The trailing 1 is the field passed to AddUpdateKey.
            Assert.Contains("[771881192]", dialogs.Texts(0))
            Assert.Contains("[771881096]1", dialogs.Texts(1))
        End Using
    End Sub

    <Fact>
    Public Sub LicensedFeaturesAreRefused()
        Dim tbl As IdxMem = Make("Name")
        AddRow(tbl, "x")
        tbl.DB.DBFormat = IdxMem.dbFormat.TAB
        tbl.DB.FileName = IO.Path.Combine(IO.Path.GetTempPath(), "idxmem-test.tab")
        IO.File.Delete(tbl.DB.PathName & "/" & tbl.DB.FileName)
        Using dialogs As New DialogCatcher
            ' All three calls refuse and show a message that ends with the same second id. The
            ' file was deleted first, so the last assertion shows nothing was written.
            Assert.False(tbl.Compress.WriteCompressed())
            Assert.Equal(0, tbl.Compress.ReadCompressed())
            Assert.False(tbl.DB.TableExists())
            Assert.Contains("[771870892][771839443]", dialogs.Texts(0))
            Assert.Contains("[771870763][771839443]", dialogs.Texts(1))
            Assert.Contains("[771839060][771839443]", dialogs.Texts(2))
        End Using
        Assert.False(IO.File.Exists(tbl.DB.PathName & "/" & tbl.DB.FileName))
    End Sub
End Class
