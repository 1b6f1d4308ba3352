Imports TORTERIO

Public Class DatabaseTests

    <Fact>
    Public Sub insertSQLData_inserts_every_row_past_the_bulk_limit()
        Fresh()
        Dim db = RalriFen.getSQLDB("localhost", "ISHCADLogging", "", "", True)
        ' Each of the 120 users gets a new Guid, so the row count read back shows that no row was
        ' dropped or merged.
        Dim users = Enumerable.Range(1, 120).Select(Function(i) CObj(New RalriFen.SQL_UserData(Guid.NewGuid, "user" & i, "device", ""))).ToList
        Assert.True(RalriFen.insertSQLData(db, users, "T_Users"))
        Assert.Equal(120, Query("SELECT * FROM T_Users").Rows.Count)
    End Sub

End Class
