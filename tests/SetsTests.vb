''' <summary>
''' Checks that Sets.Read finds a row written straight into the database and caches the dataset per
''' ESSession.
''' </summary>
Public Class SetsTests

    <Fact>
    Public Sub ReadCachesPerSession()
        Dim sets As New Sets(), gid As Guid = Guid.NewGuid(), session As New ESSession()
        ' Nothing in the module writes sets; the first read also creates the tables.
        Assert.Equal(0, sets.Read(New ESSession(), gid)._Sets.Rows.Count)
        ' Uses its own connection to Tests.db in the program folder, so this test passes only when
        ' Tests.xml names that same file.
        Using connection As New SqliteConnection("Data Source=" & IO.Path.Combine(AppContext.BaseDirectory, "Tests.db")), command As SqliteCommand = connection.CreateCommand()
            connection.Open()
            command.CommandText = "INSERT INTO Sets (GID, Name) VALUES ($gid, 'Smoke')"
            command.Parameters.AddWithValue("$gid", gid)
            command.ExecuteNonQuery()
        End Using
        Dim read As BE.Sets = sets.Read(session, gid)
        Assert.Equal("Smoke", CStr(read._Sets.Rows(0)("Name")))
        Assert.Same(read, sets.Read(session, gid))
        Assert.NotSame(read, sets.Read(New ESSession(), gid))
    End Sub

End Class
