' The Tests module's data access layer contracts, implemented by SQLiteDAL and made by DALFactory.
' Each offers what its caching access layer offers, which reads, saves and deletes through it.
Namespace Global.Telroro.Tests.IDAL

    Public Interface Actions
        Inherits ICAL.Actions
    End Interface

    Public Interface Lists
        Inherits ICAL.Lists
    End Interface

    Public Interface Sets
        Inherits ICAL.Sets
    End Interface

    Public Interface TestCases
        Inherits ICAL.TestCases
    End Interface

End Namespace
