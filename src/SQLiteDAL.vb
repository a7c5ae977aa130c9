' The Tests module's data access layer over the SQLite database that Tests.xml names.
Namespace Global.Telroro.Tests.SQLiteDAL

    ''' <summary>
    ''' Opens the database, creating its tables from Tests.sql on first use, and runs SQL with every
    ''' value bound as a parameter: the first value is $p0, the next $p1 and so on.
    ''' </summary>
    Friend Module Database

        ''' <summary>
        ''' The module's constructor sets this once, and it runs before any member is first used;
        ''' each Open makes its own connection from it.
        ''' </summary>
        Private ReadOnly connectionString As String
        ''' <summary>
        ''' False until Tests.sql has run in this process; each new process runs it again on its
        ''' first Open.
        ''' </summary>
        Private schemaApplied As Boolean

        ''' <summary>
        ''' Reads the connection string of Tests.xml; a relative database path is taken from the
        ''' program's folder.
        ''' </summary>
        Sub New()
            ' Tests.xml needs a root with a ConnectionString child; otherwise this constructor
            ' throws and the module cannot be used.
            Dim builder As New SqliteConnectionStringBuilder(XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "Tests.xml")).Root.Element("ConnectionString").Value)
            ' Path.Combine keeps a rooted path as it is, so only a relative Data Source, such as
            ' Tests.db, moves into the program folder.
            builder.DataSource = IO.Path.Combine(AppContext.BaseDirectory, builder.DataSource)
            connectionString = builder.ToString()
        End Sub

        ''' <summary>
        ''' The caller owns the command and its open connection and must dispose both, as Execute
        ''' and Fill do by putting command.Connection in their Using.
        ''' </summary>
        Private Function Open(ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim connection As New SqliteConnection(connectionString)
            connection.Open()
            Dim command As SqliteCommand = connection.CreateCommand()
            If Not schemaApplied Then
                command.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Tests.sql"))
                command.ExecuteNonQuery()
                ' This is set only after the script has run without error, so a failing script is
                ' tried again on the next Open.
                schemaApplied = True
            End If
            command.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                ' Binding is by position: values(0) is $p0 and values(1) is $p1; DBNull.Value
                ' binds as NULL.
                command.Parameters.AddWithValue("$p" & i, values(i))
            Next
            Return command
        End Function

        Friend Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using command As SqliteCommand = Open(sql, values), connection As SqliteConnection = command.Connection
                ' Returns the first column of the first row, or Nothing when there is no row, as
                ' for DELETE and UPDATE.
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Adds the rows that the query returns to the table, matching columns by name.
        ''' </summary>
        Friend Sub Fill(ByVal table As DataTable, ByVal sql As String, ByVal ParamArray values() As Object)
            ' Using disposes in reverse order, so the reader is closed before the connection it
            ' reads from.
            Using command As SqliteCommand = Open(sql, values), connection As SqliteConnection = command.Connection, reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Every returned column must exist in the table, or the DataType check
                        ' throws on Nothing; Guid columns use GetGuid because GetValue gives the
                        ' stored form, not a Guid.
                        row(reader.GetName(i)) = If(table.Columns(reader.GetName(i)).DataType Is GetType(Guid), reader.GetGuid(i), reader.GetValue(i))
                    Next
                    table.Rows.Add(row)
                End While
            End Using
        End Sub

        ''' <summary>
        ''' Returns a new dataset with the rows that the query returns in its first table.
        ''' </summary>
        Friend Function Query(Of T As {DataSet, New})(ByVal sql As String, ByVal ParamArray values() As Object) As T
            ' T must hold its main table at Tables(0), as each BE dataset does.
            Query = New T()
            Fill(Query.Tables(0), sql, values)
        End Function

        ''' <summary>
        ''' Inserts the row into the table of the same name, replacing the one with its key.
        ''' </summary>
        Friend Sub Store(ByVal row As DataRow)
            ' The names come from the row's table and must match the database; their ItemArray
            ' order pairs the nth name with $pn.
            Dim names As String() = row.Table.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName).ToArray()
            Dim parameters As String() = names.Select(Function(name, i) "$p" & i).ToArray()
            ' For a TestCases row this builds INSERT OR REPLACE INTO TestCases (GID, Name,
            ' Description, NamespaceName) VALUES ($p0, $p1, $p2, $p3), with a DBNull NamespaceName
            ' stored as NULL.
            Execute("INSERT OR REPLACE INTO " & row.Table.TableName & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", parameters) & ")", row.ItemArray)
        End Sub

    End Module

    Public Class Actions
        Implements IDAL.Actions

        ''' <summary>
        ''' No method here uses the session. An unknown GID yields an empty table, not Nothing.
        ''' </summary>
        Public Function Read(ByVal session As ESSession, ByVal actionGID As Guid) As BE.Actions Implements ICAL.Actions.Read
            Return Query(Of BE.Actions)("SELECT * FROM Actions WHERE GID = $p0", actionGID)
        End Function

        Public Sub Save(ByVal session As ESSession, ByVal actionDataSet As BE.Actions) Implements ICAL.Actions.Save
            ' Only the first row is stored; any further rows are ignored, and an empty table
            ' throws on Rows(0).
            Store(actionDataSet._Actions.Rows(0))
        End Sub

        Public Function ReadAll(ByVal session As ESSession) As BE.Actions Implements ICAL.Actions.ReadAll
            Return Query(Of BE.Actions)("SELECT * FROM Actions")
        End Function

    End Class

    Public Class Lists
        Implements IDAL.Lists

        Public Function Read(ByVal session As ESSession, ByVal listGID As Guid) As BE.Lists Implements ICAL.Lists.Read
            ' Query fills only _Lists, so a second query adds the list's links.
            Dim listDataSet As BE.Lists = Query(Of BE.Lists)("SELECT * FROM Lists WHERE GID = $p0", listGID)
            Fill(listDataSet.ListTestCases, "SELECT * FROM ListTestCases WHERE ListGID = $p0", listGID)
            Return listDataSet
        End Function

        ''' <summary>
        ''' Stores the list and replaces its test cases with those of the dataset.
        ''' </summary>
        Public Sub Save(ByVal session As ESSession, ByVal listDataSet As BE.Lists) Implements ICAL.Lists.Save
            Store(listDataSet._Lists.Rows(0))
            ' Deleting the old links first makes Save replace them rather than add to them; a
            ' dataset with no link rows leaves the list with none.
            Execute("DELETE FROM ListTestCases WHERE ListGID = $p0", listDataSet._Lists.Rows(0)("GID"))
            For Each row As DataRow In listDataSet.ListTestCases.Rows
                Store(row)
            Next
        End Sub

        Public Sub Save(ByVal session As ESSession, ByVal listDataSet As BE.Lists, ByVal namespaceName As String) Implements ICAL.Lists.Save
            Save(session, listDataSet)
            ' Save stored the row's own NamespaceName, which is DBNull in the tests; this UPDATE
            ' must come after it to overwrite that value.
            Execute("UPDATE Lists SET NamespaceName = $p0 WHERE GID = $p1", namespaceName, listDataSet._Lists.Rows(0)("GID"))
        End Sub

        Public Function ReadAll(ByVal session As ESSession) As BE.Lists Implements ICAL.Lists.ReadAll
            Return Query(Of BE.Lists)("SELECT * FROM Lists")
        End Function

        Public Function ReadAll(ByVal session As ESSession, ByVal nameSpaceName As String) As BE.Lists Implements ICAL.Lists.ReadAll
            Return Query(Of BE.Lists)("SELECT * FROM Lists WHERE NamespaceName = $p0", nameSpaceName)
        End Function

        Public Sub Delete(ByVal session As ESSession, ByVal listGID As Guid) Implements ICAL.Lists.Delete
            ' Removes the list's links too, so DoesTestCaseParticipateInList no longer counts this
            ' list.
            Execute("DELETE FROM ListTestCases WHERE ListGID = $p0", listGID)
            Execute("DELETE FROM Lists WHERE GID = $p0", listGID)
        End Sub

        Public Function DoesTestCaseParticipateInList(ByVal session As ESSession, ByVal testCaseGID As Guid) As Boolean Implements ICAL.Lists.DoesTestCaseParticipateInList
            ' EXISTS yields 0 or 1, which SQLite returns as a 64-bit integer, hence CLng before
            ' comparing with 1.
            Return CLng(Execute("SELECT EXISTS (SELECT 1 FROM ListTestCases WHERE TestCaseGID = $p0)", testCaseGID)) = 1
        End Function

    End Class

    Public Class Sets
        Implements IDAL.Sets

        Public Function Read(ByVal session As ESSession, ByVal setGID As Guid) As BE.Sets Implements ICAL.Sets.Read
            Return Query(Of BE.Sets)("SELECT * FROM Sets WHERE GID = $p0", setGID)
        End Function

    End Class

    Public Class TestCases
        Implements IDAL.TestCases

        Public Function Read(ByVal session As ESSession, ByVal testCaseGID As Guid) As BE.TestCases Implements ICAL.TestCases.Read
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases WHERE GID = $p0", testCaseGID)
        End Function

        Public Sub Save(ByVal session As ESSession, ByVal testCaseDataSet As BE.TestCases) Implements ICAL.TestCases.Save
            Store(testCaseDataSet._TestCases.Rows(0))
        End Sub

        Public Sub Save(ByVal session As ESSession, ByVal testCaseDataSet As BE.TestCases, ByVal namespaceName As String) Implements ICAL.TestCases.Save
            Save(session, testCaseDataSet)
            Execute("UPDATE TestCases SET NamespaceName = $p0 WHERE GID = $p1", namespaceName, testCaseDataSet._TestCases.Rows(0)("GID"))
        End Sub

        Public Function ReadAll(ByVal session As ESSession) As BE.TestCases Implements ICAL.TestCases.ReadAll
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases")
        End Function

        Public Function ReadAll(ByVal session As ESSession, ByVal nameSpaceName As String) As BE.TestCases Implements ICAL.TestCases.ReadAll
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases WHERE NamespaceName = $p0", nameSpaceName)
        End Function

        Public Function ReadAllForExport(ByVal session As ESSession) As BE.TestCases Implements ICAL.TestCases.ReadAllForExport
            ' SQLite sorts NULL before any value in ascending order, so test cases without a
            ' namespace come first.
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases ORDER BY NamespaceName, Name")
        End Function

        Public Sub Delete(ByVal session As ESSession, ByVal testCaseGID As Guid) Implements ICAL.TestCases.Delete
            ' Only the TestCases row is deleted; ListTestCases rows that name the GID are left as
            ' they are.
            Execute("DELETE FROM TestCases WHERE GID = $p0", testCaseGID)
        End Sub

        Public Function ReadByName(ByVal session As ESSession, ByVal name As String) As BE.TestCases Implements ICAL.TestCases.ReadByName
            ' Compares the whole value with =, so "Login" does not match "Login 1".
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases WHERE Name = $p0", name)
        End Function

        Public Function ReadByDescription(ByVal session As ESSession, ByVal description As String) As BE.TestCases Implements ICAL.TestCases.ReadByDescription
            Return Query(Of BE.TestCases)("SELECT * FROM TestCases WHERE Description = $p0", description)
        End Function

    End Class

End Namespace
