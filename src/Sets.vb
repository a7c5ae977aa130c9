' Gives cached read access to set records. Read keeps a GID-keyed cache in the session's
' transaction-scoped local cache, built from the "Cache_Sets" section on first use. It calls the
' shared data-access object only on a miss.
Imports Telroro.Framework
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Caches
Public Class Sets
    Implements ICAL.Sets

    Private Const cacheKeyForGID As String = "B2344D0C-000A-49CD-BF7B-56AEEFE252BD"


    Private Shared dal As IDAL.Sets = DALFactory.Sets.Create()


    Private ReadOnly Property cacheForGID(ByVal session As ESSession) As Caches.IDAL.Caches
        Get
            Dim localcache As IAnyCache = session.GetLocalCache(CacheScope.TransactionSession)
            cacheForGID = CType(localcache.GetFromCache(Sets.cacheKeyForGID),  Caches.IDAL.Caches) 
            If cacheForGID Is Nothing Then
                cacheForGID = CType(localcache.SetInCache(Sets.cacheKeyForGID, Caches.Factory.Caches.Create("Tests.xml", "Cache_Sets")), Caches.IDAL.Caches)
            End If
        End Get
    End Property

    Public Function Read(ByVal session As Platform.ESSession, ByVal setGID As System.Guid) As BE.Sets Implements ICAL.Sets.Read
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = setGID.ToString()
        SyncLock Me
            If cache.Contains(key) Then
                Return CType(cache.Item(key), BE.Sets)

            End If
            ' On a miss the loaded record is added under the GID's string key, and the value Add
            ' returns is what the caller receives.
            Return CType(cache.Add(key, Sets.dal.Read(session, setGID)), BE.Sets)

        End SyncLock
    End Function

End Class
