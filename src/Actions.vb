' Caches action records per session in front of a shared data-access object. Read serves a GID
' from a cache held in the session's transaction-scoped local cache and loads it on a miss. Save
' evicts that GID's entry before writing, and ReadAll always goes straight to the data layer.
Imports Telroro.Framework
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Caches

Public Class Actions
    Implements ICAL.Actions

    ''' <summary>
    ''' Key under which this class's GID cache sits in the session's local cache; each class here
    ''' uses its own key, so their caches stay apart.
    ''' </summary>
    Private Const cacheKeyForGID As String = "498952A2-7820-4602-9376-092462D0FE77"


    Private Shared dal As IDAL.Actions = DALFactory.Actions.Create()


    ''' <summary>
    ''' Built lazily: the first access in a transaction session creates the cache from the
    ''' "Cache_Actions" section and stores it, and later accesses reuse that stored instance.
    ''' </summary>
    Private ReadOnly Property cacheForGID(ByVal session As ESSession) As Caches.IDAL.Caches
        Get
            Dim localcache As IAnyCache = session.GetLocalCache(CacheScope.TransactionSession)
            cacheForGID = CType(localcache.GetFromCache(Actions.cacheKeyForGID),  Caches.IDAL.Caches) 
            If cacheForGID Is Nothing Then
                cacheForGID = CType(localcache.SetInCache(Actions.cacheKeyForGID, Caches.Factory.Caches.Create("Tests.xml", "Cache_Actions")), Caches.IDAL.Caches)
            End If
        End Get
    End Property

    Public Function Read(ByVal session As Platform.ESSession, ByVal actionGID As System.Guid) As BE.Actions Implements ICAL.Actions.Read
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = actionGID.ToString()
        SyncLock Me
            If cache.Contains(key) Then
                Return CType(cache.Item(key), BE.Actions)

            End If
            Return CType(cache.Add(key, Actions.dal.Read(session, actionGID)), BE.Actions)

        End SyncLock
    End Function

    Public Sub Save(ByVal session As Platform.ESSession, ByVal actionDataSet As BE.Actions) Implements ICAL.Actions.Save
        If actionDataSet._Actions.Rows.Count = 1 Then
            Dim _dsRow As BE.Actions.ActionsRow = CType(actionDataSet._Actions.Rows(0), BE.Actions.ActionsRow)
            Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
            Dim key As String = _dsRow.GID.ToString()
            SyncLock Me
                ' Evicting before saving means the next Read reloads from the data layer, even if
                ' the save throws.
                cache.Remove(key)
                Actions.dal.Save(session, actionDataSet)
            End SyncLock

        End If

    End Sub

    Public Function ReadAll(ByVal session As Platform.ESSession) As BE.Actions Implements ICAL.Actions.ReadAll
        Return Actions.dal.ReadAll(session)
    End Function


End Class
