' Caches list records per session in front of a shared data-access object. Read returns a GID's
' entry from the transaction-scoped cache, or loads it and caches it. Both Save overloads and
' Delete evict that GID's entry before calling the data layer, so later Reads in the session pick
' up the change. Both ReadAll overloads and the participation check go to the data layer on every
' call.
Imports Telroro.Framework
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Caches
Public Class Lists
    Implements ICAL.Lists

    Private Const cacheKeyForGID As String = "28ABC1F5-EBEC-4733-8982-67B442623D0C"


    Private Shared dal As IDAL.Lists = DALFactory.Lists.Create()


    Private ReadOnly Property cacheForGID(ByVal session As ESSession) As Caches.IDAL.Caches
        Get
            Dim localcache As IAnyCache = session.GetLocalCache(CacheScope.TransactionSession)
            cacheForGID = CType(localcache.GetFromCache(cacheKeyForGID),  Caches.IDAL.Caches) 
            If cacheForGID Is Nothing Then
                cacheForGID = CType(localcache.SetInCache(cacheKeyForGID, Caches.Factory.Caches.Create("Tests.xml", "Cache_Lists")), Caches.IDAL.Caches)
            End If
        End Get
    End Property

    Public Function Read(ByVal session As Platform.ESSession, ByVal listGID As System.Guid) As BE.Lists Implements ICAL.Lists.Read
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = listGID.ToString()
        ' The lock makes the Contains check and the Add one step on this instance, so two callers
        ' sharing it cannot both miss and load the same GID.
        SyncLock Me
            If cache.Contains(key) Then
                Return CType(cache.Item(key), BE.Lists)

            End If
            Return CType(cache.Add(key, dal.Read(session, listGID)), BE.Lists)

        End SyncLock
    End Function

    Public Sub Save(ByVal session As Platform.ESSession, ByVal listDataSet As BE.Lists) Implements ICAL.Lists.Save
        ' Acts only when the data set holds exactly one list row, because that row's GID is the
        ' cache key; with zero or several rows nothing is evicted or saved.
        If listDataSet._Lists.Rows.Count = 1 Then
            Dim _dsRow As BE.Lists.ListsRow = CType(listDataSet._Lists.Rows(0), BE.Lists.ListsRow)
            Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
            Dim key As String = _dsRow.GID.ToString()
            SyncLock Me
                cache.Remove(key)
                dal.Save(session, listDataSet)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Like the two-argument Save, but passes the namespace name on to the data layer; the cache
    ''' key does not include the namespace.
    ''' </summary>
    Public Sub Save(ByVal session As Platform.ESSession, ByVal listDataSet As BE.Lists, ByVal namespaceName As String) Implements ICAL.Lists.Save
        If listDataSet._Lists.Rows.Count = 1 Then
            Dim _dsRow As BE.Lists.ListsRow = CType(listDataSet._Lists.Rows(0), BE.Lists.ListsRow)
            Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
            Dim key As String = _dsRow.GID.ToString()
            SyncLock Me
                cache.Remove(key)
                dal.Save(session, listDataSet, namespaceName)
            End SyncLock
        End If
    End Sub

    Public Function ReadAll(ByVal session As Platform.ESSession) As BE.Lists Implements ICAL.Lists.ReadAll
        Return Lists.dal.ReadAll(session)
    End Function

    Public Function ReadAll(session As ESSession, nameSpaceName As String) As BE.Lists Implements ICAL.Lists.ReadAll
        Return dal.ReadAll(session, nameSpaceName)
    End Function

    ''' <summary>
    ''' Evicts before deleting, so a later Read in this session does not return the removed list.
    ''' </summary>
    Public Sub Delete(session As ESSession, listGID As System.Guid) Implements ICAL.Lists.Delete
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = listGID.ToString()
        SyncLock Me
                cache.Remove(key)
                dal.Delete(session, listGID)
            End SyncLock
    End Sub

    ''' <summary>
    ''' Answered by the data layer on each call; the cache is not consulted.
    ''' </summary>
    Public Function DoesTestCaseParticipateInList(session As ESSession, testCaseGID As Guid) As Boolean Implements ICAL.Lists.DoesTestCaseParticipateInList
        Return dal.DoesTestCaseParticipateInList(session, testCaseGID)
    End Function

End Class
