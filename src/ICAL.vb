' The Tests module's caching access layer contracts, implemented by the classes of this project.
Namespace Global.Telroro.Tests.ICAL

    Public Interface Actions
        ''' <summary>
        ''' Read returns a dataset whose table holds the row with that GID, or no row when there is
        ''' none, rather than Nothing.
        ''' </summary>
        Function Read(ByVal session As ESSession, ByVal actionGID As Guid) As BE.Actions
        Sub Save(ByVal session As ESSession, ByVal actionDataSet As BE.Actions)
        Function ReadAll(ByVal session As ESSession) As BE.Actions
    End Interface

    Public Interface Lists
        Function Read(ByVal session As ESSession, ByVal listGID As Guid) As BE.Lists
        Sub Save(ByVal session As ESSession, ByVal listDataSet As BE.Lists)
        ''' <summary>
        ''' Saves as the two-argument Save does, then files the list under namespaceName; the other
        ''' overload leaves the namespace as the row has it.
        ''' </summary>
        Sub Save(ByVal session As ESSession, ByVal listDataSet As BE.Lists, ByVal namespaceName As String)
        Function ReadAll(ByVal session As ESSession) As BE.Lists
        Function ReadAll(ByVal session As ESSession, ByVal nameSpaceName As String) As BE.Lists
        Sub Delete(ByVal session As ESSession, ByVal listGID As Guid)
        ''' <summary>
        ''' True when any saved list links the test case through ListTestCases.
        ''' </summary>
        Function DoesTestCaseParticipateInList(ByVal session As ESSession, ByVal testCaseGID As Guid) As Boolean
    End Interface

    Public Interface Sets
        Function Read(ByVal session As ESSession, ByVal setGID As Guid) As BE.Sets
    End Interface

    Public Interface TestCases
        Function Read(ByVal session As ESSession, ByVal testCaseGID As Guid) As BE.TestCases
        Sub Save(ByVal session As ESSession, ByVal testCaseDataSet As BE.TestCases)
        Sub Save(ByVal session As ESSession, ByVal testCaseDataSet As BE.TestCases, ByVal namespaceName As String)
        Function ReadAll(ByVal session As ESSession) As BE.TestCases
        Function ReadAll(ByVal session As ESSession, ByVal nameSpaceName As String) As BE.TestCases
        ''' <summary>
        ''' Returns every test case ordered by NamespaceName, then Name; ReadAll promises no order.
        ''' </summary>
        Function ReadAllForExport(ByVal session As ESSession) As BE.TestCases
        Sub Delete(ByVal session As ESSession, ByVal testCaseGID As Guid)
        ''' <summary>
        ''' ReadByName and ReadByDescription match the whole value, so a name with a suffix added is
        ''' not found.
        ''' </summary>
        Function ReadByName(ByVal session As ESSession, ByVal name As String) As BE.TestCases
        Function ReadByDescription(ByVal session As ESSession, ByVal description As String) As BE.TestCases
    End Interface

End Namespace
