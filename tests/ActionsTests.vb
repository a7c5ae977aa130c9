''' <summary>
''' Checks Actions against the SQLite database: a saved action reads back by GID, and a repeat Read
''' in one ESSession returns the same dataset object while a new session gets another. Save evicts
''' the session's copy, and a dataset of two rows is not written at all. Every test uses a new GID,
''' since all tests share one database file.
''' </summary>
Public Class ActionsTests

    Private ReadOnly actions As New Actions()

    Private Shared Function Action(ByVal gid As Guid, ByVal name As String) As BE.Actions
        Action = New BE.Actions()
        Action._Actions.Rows.Add(gid, name)
    End Function

    <Fact>
    Public Sub ReadCachesPerSession()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        actions.Save(session, Action(gid, "Open"))
        Dim read As BE.Actions = actions.Read(session, gid)
        Assert.Equal("Open", CStr(read._Actions.Rows(0)("Name")))
        Assert.Same(read, actions.Read(session, gid))
        Assert.NotSame(read, actions.Read(New ESSession(), gid))
    End Sub

    <Fact>
    Public Sub SaveStoresAndEvicts()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        actions.Save(session, Action(gid, "Open"))
        ' Reading here caches the "Open" copy, so the next assertion passes only if Save dropped
        ' it.
        actions.Read(session, gid)
        actions.Save(session, Action(gid, "Close"))
        Assert.Equal("Close", CStr(actions.Read(session, gid)._Actions.Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub SaveLeavesOtherRowCountsAlone()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        ' This Read comes before any Save, so the cached dataset holds no row for gid.
        Dim cached As BE.Actions = actions.Read(session, gid)
        Dim twoRows As BE.Actions = Action(gid, "Open")
        twoRows._Actions.Rows.Add(Guid.NewGuid(), "Close")
        actions.Save(session, twoRows)
        Assert.Same(cached, actions.Read(session, gid))
        Assert.Equal(0, actions.Read(New ESSession(), gid)._Actions.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadAllReturnsEveryAction()
        Dim gid As Guid = Guid.NewGuid(), session As New ESSession()
        actions.Save(session, Action(gid, "Open"))
        Assert.Contains(actions.ReadAll(session)._Actions.Rows.Cast(Of BE.Actions.ActionsRow)(), Function(row) row.GID = gid)
    End Sub

End Class
