' Makes the Tests module's data access layer: the SQLite one.
Namespace Global.Telroro.Tests.DALFactory

    Public Class Actions
        ''' <summary>
        ''' Each factory returns a new SQLiteDAL object typed as its IDAL contract, so callers see
        ''' only the contract; all four factories here return SQLite implementations.
        ''' </summary>
        Public Shared Function Create() As IDAL.Actions
            Return New SQLiteDAL.Actions()
        End Function
    End Class

    Public Class Lists
        Public Shared Function Create() As IDAL.Lists
            Return New SQLiteDAL.Lists()
        End Function
    End Class

    Public Class Sets
        Public Shared Function Create() As IDAL.Sets
            Return New SQLiteDAL.Sets()
        End Function
    End Class

    Public Class TestCases
        Public Shared Function Create() As IDAL.TestCases
            Return New SQLiteDAL.TestCases()
        End Function
    End Class

End Namespace
