''' <summary>
''' Checks TestCases against the SQLite database: Read is cached per ESSession, both Save overloads
''' and Delete evict the cached copy, and the namespace overload files the test case. Two-row
''' datasets are neither written nor evicted. ReadAll can be limited to a namespace,
''' ReadAllForExport orders by namespace then name, and ReadByName and ReadByDescription match
''' exactly. Names, descriptions and namespaces come from new Guids, so rows left by other tests in
''' the shared database don't match.
''' </summary>
Public Class TestCasesTests

    Private ReadOnly testCases As New TestCases()

    ''' <summary>
    ''' Values go in column order GID, Name, Description, NamespaceName; description defaults to an
    ''' empty string, not DBNull, and NamespaceName stays null until a namespace Save.
    ''' </summary>
    Private Shared Function TestCase(ByVal gid As Guid, ByVal name As String, Optional ByVal description As String = "") As BE.TestCases
        TestCase = New BE.TestCases()
        TestCase._TestCases.Rows.Add(gid, name, description, DBNull.Value)
    End Function

    ''' <summary>
    ''' Projects rows to their GIDs so the assertions can compare sequences.
    ''' </summary>
    Private Shared Function GIDs(ByVal testCaseDataSet As BE.TestCases) As IEnumerable(Of Guid)
        Return testCaseDataSet._TestCases.Rows.Cast(Of BE.TestCases.TestCasesRow)().Select(Function(row) row.GID)
    End Function

    <Fact>
    Public Sub ReadCachesPerSession()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        testCases.Save(session, TestCase(gid, "Login"))
        Dim read As BE.TestCases = testCases.Read(session, gid)
        Assert.Equal("Login", CStr(read._TestCases.Rows(0)("Name")))
        Assert.Same(read, testCases.Read(session, gid))
        Assert.NotSame(read, testCases.Read(New ESSession(), gid))
    End Sub

    <Fact>
    Public Sub SaveEvictsAndSaveWithANamespaceFilesTheTestCase()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession(), namespaceName As String = Guid.NewGuid().ToString()
        testCases.Save(session, TestCase(gid, "Login"))
        ' Caches the "Login" copy, so the "Logout" read below proves that the namespace Save
        ' evicted it.
        testCases.Read(session, gid)
        testCases.Save(session, TestCase(gid, "Logout"), namespaceName)
        Dim read As BE.TestCases = testCases.Read(session, gid)
        Assert.Equal("Logout", CStr(read._TestCases.Rows(0)("Name")))
        Assert.Equal(namespaceName, CStr(read._TestCases.Rows(0)("NamespaceName")))
        ' A Save without a namespace must evict too, which the name "Search" checks.
        testCases.Save(session, TestCase(gid, "Search"))
        Assert.Equal("Search", CStr(testCases.Read(session, gid)._TestCases.Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub SaveLeavesOtherRowCountsAlone()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        Dim cached As BE.TestCases = testCases.Read(session, gid)
        Dim twoRows As BE.TestCases = TestCase(gid, "Login")
        twoRows._TestCases.Rows.Add(Guid.NewGuid(), "Logout", "", DBNull.Value)
        testCases.Save(session, twoRows)
        ' The namespace overload gets the same two rows and must also leave the cache and the
        ' database alone.
        testCases.Save(session, twoRows, "Skipped")
        Assert.Same(cached, testCases.Read(session, gid))
        Assert.Equal(0, testCases.Read(New ESSession(), gid)._TestCases.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadAllReturnsEveryTestCaseOrThoseOfANamespace()
        Dim filed As Guid = Guid.NewGuid(), other As Guid = Guid.NewGuid(), session As New ESSession(), namespaceName As String = Guid.NewGuid().ToString()
        testCases.Save(session, TestCase(filed, "Login"), namespaceName)
        testCases.Save(session, TestCase(other, "Logout"))
        ' Superset is used because other tests' rows share the database; the namespace query must
        ' return filed alone.
        Assert.Superset(New HashSet(Of Guid)({filed, other}), GIDs(testCases.ReadAll(session)).ToHashSet())
        Assert.Equal({filed}, GIDs(testCases.ReadAll(session, namespaceName)))
    End Sub

    <Fact>
    Public Sub ReadAllForExportOrdersByNamespaceThenName()
        Dim prefix As String = Guid.NewGuid().ToString(), session As New ESSession()
        Dim secondNamespace As Guid = Guid.NewGuid(), firstNamespaceC As Guid = Guid.NewGuid(), firstNamespaceB As Guid = Guid.NewGuid()
        ' These are saved in neither namespace nor name order, so the asserted order can only come
        ' from the query.
        testCases.Save(session, TestCase(secondNamespace, "A"), prefix & "-2")
        testCases.Save(session, TestCase(firstNamespaceC, "C"), prefix & "-1")
        testCases.Save(session, TestCase(firstNamespaceB, "B"), prefix & "-1")
        Dim exported As List(Of Guid) = GIDs(testCases.ReadAllForExport(session)).ToList()
        ' Keeps the three GIDs in export order: namespace prefix-1 comes before prefix-2, and
        ' inside prefix-1 B comes before C, though C was saved first.
        Assert.Equal({firstNamespaceB, firstNamespaceC, secondNamespace}, exported.Where(Function(gid) {secondNamespace, firstNamespaceC, firstNamespaceB}.Contains(gid)))
    End Sub

    <Fact>
    Public Sub DeleteEvictsAndDeletesTheTestCase()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        testCases.Save(session, TestCase(gid, "Login"))
        ' Caches the row, so the empty read after Delete shows that the cached copy was evicted.
        testCases.Read(session, gid)
        testCases.Delete(session, gid)
        Assert.Equal(0, testCases.Read(session, gid)._TestCases.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadByNameReturnsTheTestCasesOfThatName()
        Dim gid As Guid = Guid.NewGuid(), name As String = Guid.NewGuid().ToString(), session As New ESSession()
        testCases.Save(session, TestCase(gid, name))
        ' The "-other" value starts with the searched name, so only an exact match leaves it out.
        testCases.Save(session, TestCase(Guid.NewGuid(), name & "-other"))
        Assert.Equal({gid}, GIDs(testCases.ReadByName(session, name)))
    End Sub

    <Fact>
    Public Sub ReadByDescriptionReturnsTheTestCasesOfThatDescription()
        Dim gid As Guid = Guid.NewGuid(), description As String = Guid.NewGuid().ToString(), session As New ESSession()
        testCases.Save(session, TestCase(gid, "Login", description))
        testCases.Save(session, TestCase(Guid.NewGuid(), "Login", description & "-other"))
        Assert.Equal({gid}, GIDs(testCases.ReadByDescription(session, description)))
    End Sub

End Class
