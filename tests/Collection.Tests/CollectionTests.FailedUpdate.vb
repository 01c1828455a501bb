Partial Public Class CollectionTests
    ' A title update whose write fails ends as failed and keeps the title's genre and actor links.
    <Fact>
    Public Sub FailedTitleUpdateKeepsLinks()
        ' Opens the test's database file directly, beside Collection, and adds a trigger that
        ' makes any UPDATE of tblTitles abort with a disk-full error, so the update job's write is
        ' bound to fail.
        Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strData & "belnebex.mdb;")
        objConnection.Open()
        Dim objCommand = objConnection.CreateCommand()
        objCommand.CommandText = "CREATE TRIGGER full BEFORE UPDATE ON tblTitles BEGIN SELECT RAISE(ABORT, 'database or disk is full'); END"
        objCommand.ExecuteNonQuery()
        objConnection.Close()
        ' Title 2 is Beta, seeded with genre Crime and actor Thomas Berger. UpdateTitle only
        ' starts the job, so the test polls UpdateTitleFinished before reading UpdateTitleFailed,
        ' then reloads Beta to check that neither its genre nor its actor link was lost.
        Assert.True(objCollection.UpdateTitle(2, "OFDb.de", "7001"))
        Assert.True(WaitFor(Function() objCollection.UpdateTitleFinished()))
        Assert.True(objCollection.UpdateTitleFailed())
        objCollection.LoadTitle("2")
        Assert.Equal({"Beta", "Crime"}, {objCollection.ItemTitle(), objCollection.ItemGenre()})
        Assert.Equal("2:Thomas Berger", Items(objCollection.GetFocusTable("Actors", "List", "nvcName", "ASC", "Title", "2", 4, 1)))
    End Sub
End Class
