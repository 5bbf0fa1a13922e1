Public Class TableTests
    <Fact>
    Public Sub DefineAddReadCount()
        Dim tbl As New IdxMem
        tbl.Setup(0) = "Name"
        tbl.Setup(1) = "City"
        Assert.True(tbl.Setup.Close())
        Assert.True(tbl.Data.Add())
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
End Class
Public Class ProbeTests
    <Fact>
    Public Sub SecondCloseShown()
        Dim tbl As New IdxMem
        tbl.Setup(0) = "Name"
        tbl.Setup.Close()
        Using dialogs As New DialogCatcher
            Assert.False(tbl.Setup.Close())
            Assert.Contains("[771839752]", dialogs.AllText)
        End Using
    End Sub
End Class
