''' <summary>
''' Checks Lists against the SQLite database: Read returns the list with its ListTestCases links and
''' is cached per ESSession. Both Save overloads and Delete evict the cached copy, the namespace
''' overload files the list, ReadAll can be limited to a namespace, and saving a list replaces its
''' links. Datasets with more than one list row are expected to be neither written nor evicted. New
''' GIDs and namespaces keep each test apart in the shared database.
''' </summary>
Public Class ListsTests

    Private ReadOnly lists As New Lists()

    ''' <summary>
    ''' Every link row takes the list's own gid as its ListGID, the key by which Save clears old
    ''' links.
    ''' </summary>
    Private Shared Function List(ByVal gid As Guid, ByVal name As String, ByVal ParamArray testCaseGIDs() As Guid) As BE.Lists
        List = New BE.Lists()
        List._Lists.Rows.Add(gid, name, DBNull.Value)
        For Each testCaseGID As Guid In testCaseGIDs
            List.ListTestCases.Rows.Add(gid, testCaseGID)
        Next
    End Function

    Private Shared Function GIDs(ByVal listDataSet As BE.Lists) As IEnumerable(Of Guid)
        Return listDataSet._Lists.Rows.Cast(Of BE.Lists.ListsRow)().Select(Function(row) row.GID)
    End Function

    <Fact>
    Public Sub ReadReturnsTheListWithItsTestCasesAndCachesPerSession()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        lists.Save(session, List(gid, "Smoke", Guid.NewGuid(), Guid.NewGuid()))
        Dim read As BE.Lists = lists.Read(session, gid)
        Assert.Equal("Smoke", CStr(read._Lists.Rows(0)("Name")))
        Assert.Equal(2, read.ListTestCases.Rows.Count)
        Assert.Same(read, lists.Read(session, gid))
        Assert.NotSame(read, lists.Read(New ESSession(), gid))
    End Sub

    <Fact>
    Public Sub SaveEvictsAndSaveWithANamespaceFilesTheList()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession(), namespaceName As String = Guid.NewGuid().ToString()
        lists.Save(session, List(gid, "Smoke"))
        ' Caches the "Smoke" copy, so reading "Regression" next proves that the namespace Save
        ' evicted it.
        lists.Read(session, gid)
        lists.Save(session, List(gid, "Regression"), namespaceName)
        Dim read As BE.Lists = lists.Read(session, gid)
        Assert.Equal("Regression", CStr(read._Lists.Rows(0)("Name")))
        Assert.Equal(namespaceName, CStr(read._Lists.Rows(0)("NamespaceName")))
        ' A Save without a namespace afterwards must evict again, which the name "Nightly" checks.
        lists.Save(session, List(gid, "Nightly"))
        Assert.Equal("Nightly", CStr(lists.Read(session, gid)._Lists.Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub SaveLeavesOtherRowCountsAlone()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        Dim cached As BE.Lists = lists.Read(session, gid)
        Dim twoRows As BE.Lists = List(gid, "Smoke")
        twoRows._Lists.Rows.Add(Guid.NewGuid(), "Nightly", DBNull.Value)
        lists.Save(session, twoRows)
        ' The namespace overload gets the same two rows and must leave the cache and the database
        ' alike.
        lists.Save(session, twoRows, "Skipped")
        Assert.Same(cached, lists.Read(session, gid))
        Assert.Equal(0, lists.Read(New ESSession(), gid)._Lists.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadAllReturnsEveryListOrThoseOfANamespace()
        Dim filed As Guid = Guid.NewGuid(), other As Guid = Guid.NewGuid(), session As New ESSession(), namespaceName As String = Guid.NewGuid().ToString()
        lists.Save(session, List(filed, "Smoke"), namespaceName)
        lists.Save(session, List(other, "Nightly"))
        ' Superset is used because other tests' lists share the database; the namespace query must
        ' return filed alone.
        Assert.Superset(New HashSet(Of Guid)({filed, other}), GIDs(lists.ReadAll(session)).ToHashSet())
        Assert.Equal({filed}, GIDs(lists.ReadAll(session, namespaceName)))
    End Sub

    <Fact>
    Public Sub DeleteEvictsAndDeletesTheListAndItsTestCases()
        Dim gid As Guid = Guid.NewGuid(), testCaseGID As Guid = Guid.NewGuid(), session As New ESSession()
        lists.Save(session, List(gid, "Smoke", testCaseGID))
        ' Caches the list, so the empty read after Delete shows that the copy was evicted.
        lists.Read(session, gid)
        lists.Delete(session, gid)
        Assert.Equal(0, lists.Read(session, gid)._Lists.Rows.Count)
        ' The link went with the list, so testCaseGID is now on no list.
        Assert.False(lists.DoesTestCaseParticipateInList(session, testCaseGID))
    End Sub

    <Fact>
    Public Sub DoesTestCaseParticipateInListFollowsTheSavedTestCases()
        Dim gid As Guid = Guid.NewGuid(), dropped As Guid = Guid.NewGuid(), kept As Guid = Guid.NewGuid(), session As New ESSession()
        lists.Save(session, List(gid, "Smoke", dropped))
        Assert.True(lists.DoesTestCaseParticipateInList(session, dropped))
        Assert.False(lists.DoesTestCaseParticipateInList(session, kept))
        ' Saving a list replaces its test cases.
        lists.Save(session, List(gid, "Smoke", kept))
        Assert.False(lists.DoesTestCaseParticipateInList(session, dropped))
        Assert.True(lists.DoesTestCaseParticipateInList(session, kept))
    End Sub

End Class
