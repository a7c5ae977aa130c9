' The Tests module's business entities: typed DataSets, each holding the table named like it.
Namespace Global.Telroro.Tests.BE

    ''' <summary>
    ''' A table whose rows are made as TRow, with a Guid GID column and text columns of the given names.
    ''' </summary>
    Public Class GIDTable(Of TRow As GIDRow)
        Inherits DataTable

        ''' <summary>
        ''' GID is always the first column, followed by columnNames in the order given; Rows.Add
        ''' with a value array depends on that order, for example Rows.Add(gid, name, description,
        ''' namespaceName) for TestCases.
        ''' </summary>
        Public Sub New(ByVal tableName As String, ByVal ParamArray columnNames() As String)
            MyBase.New(tableName)
            Columns.Add("GID", GetType(Guid))
            For Each columnName As String In columnNames
                Columns.Add(columnName, GetType(String))
            Next
        End Sub

        ''' <summary>
        ''' DataTable calls this for every new row, from NewRow and from Rows.Add, so each row is a
        ''' TRow; TRow therefore needs a public constructor taking a DataRowBuilder, or
        ''' CreateInstance throws.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), builder), DataRow)
        End Function

    End Class

    Public Class GIDRow
        Inherits DataRow

        Public Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property GID As Guid
            Get
                ' The cast throws when GID holds DBNull, so every row needs its GID set.
                Return CType(Me("GID"), Guid)
            End Get
        End Property

    End Class

    Public Class Actions
        Inherits DataSet

        ''' <summary>
        ''' The field initializer creates this before New runs; New adds it first, making it
        ''' Tables(0), the table that SQLiteDAL's Query fills.
        ''' </summary>
        Public ReadOnly _Actions As New GIDTable(Of ActionsRow)("Actions", "Name")

        Public Sub New()
            Tables.Add(_Actions)
        End Sub

        Public Class ActionsRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

        End Class

    End Class

    Public Class Sets
        Inherits DataSet

        Public ReadOnly _Sets As New GIDTable(Of GIDRow)("Sets", "Name")

        Public Sub New()
            Tables.Add(_Sets)
        End Sub

    End Class

    ''' <summary>
    ''' A list, with the test cases on it in ListTestCases.
    ''' </summary>
    Public Class Lists
        Inherits DataSet

        Public ReadOnly _Lists As New GIDTable(Of ListsRow)("Lists", "Name", "NamespaceName")
        ''' <summary>
        ''' An untyped table of links between lists and test cases; New adds its columns, ListGID
        ''' before TestCaseGID, which is the order Rows.Add takes.
        ''' </summary>
        Public ReadOnly ListTestCases As New DataTable("ListTestCases")

        Public Sub New()
            ' _Lists goes in first because Query fills only Tables(0); a separate query fills
            ' ListTestCases.
            Tables.Add(_Lists)
            ListTestCases.Columns.Add("ListGID", GetType(Guid))
            ListTestCases.Columns.Add("TestCaseGID", GetType(Guid))
            Tables.Add(ListTestCases)
        End Sub

        Public Class ListsRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

        End Class

    End Class

    Public Class TestCases
        Inherits DataSet

        Public ReadOnly _TestCases As New GIDTable(Of TestCasesRow)("TestCases", "Name", "Description", "NamespaceName")

        Public Sub New()
            Tables.Add(_TestCases)
        End Sub

        Public Class TestCasesRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

        End Class

    End Class

End Namespace
