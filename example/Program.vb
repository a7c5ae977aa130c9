' Saves two test cases under a namespace new for this run, puts one on a list, reads them back and
' deletes the one that is on no list.
Module Program

    Sub Main()
        Dim session As New ESSession(), testCases As New TestCases(), lists As New Lists()
        ' run is the first 8 hex digits of a new Guid ("N" has no hyphens), so the namespace and
        ' the names built from it are new each run, and ReadAll and ReadByName see only this run's
        ' rows.
        Dim run As String = Guid.NewGuid().ToString("N").Substring(0, 8), namespaceName As String = "Example " & run
        Dim listed As Guid = Guid.NewGuid(), unlisted As Guid = Guid.NewGuid()
        For Each gid As Guid In {listed, unlisted}
            Dim testCase As New BE.TestCases()
            ' Values go in column order GID, Name, Description, NamespaceName; NamespaceName is
            ' left null because the namespace is passed to Save instead.
            testCase._TestCases.Rows.Add(gid, If(gid = listed, "Login ", "Logout ") & run, "", DBNull.Value)
            testCases.Save(session, testCase, namespaceName)
        Next
        Dim list As New BE.Lists()
        list._Lists.Rows.Add(Guid.NewGuid(), "Smoke " & run, DBNull.Value)
        ' Only listed gets a link row, with its ListGID taken from the list's own row, so unlisted
        ' is on no list.
        list.ListTestCases.Rows.Add(list._Lists.Rows(0)("GID"), listed)
        lists.Save(session, list)

        Console.WriteLine("ReadAll of {0}:", namespaceName)
        For Each row As BE.TestCases.TestCasesRow In testCases.ReadAll(session, namespaceName)._TestCases.Rows
            Console.WriteLine("  {0}, on a list: {1}", row("Name"), lists.DoesTestCaseParticipateInList(session, row.GID))
        Next
        Console.WriteLine("ReadByName Login {0}: {1} test case(s)", run, testCases.ReadByName(session, "Login " & run)._TestCases.Rows.Count)
        testCases.Delete(session, unlisted)
        Console.WriteLine("After Delete, ReadAll of {0}: {1} test case(s)", namespaceName, testCases.ReadAll(session, namespaceName)._TestCases.Rows.Count)
    End Sub

End Module
