' Caches test-case records per session in front of a shared data-access object. Read returns a
' GID's entry from the transaction-scoped cache, or loads it and caches it. Both Save overloads
' and Delete evict that GID's entry first, so the next Read reloads from the data layer. The
' ReadAll overloads, the export read and the name and description lookups bypass the cache
' entirely.
Imports Telroro.Framework
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Caches

Public Class TestCases
    Implements ICAL.TestCases

    Private Const cacheKeyForGID As String = "457EBD31-5437-4AF2-8922-410CDB9827B5"


    Private Shared dal As IDAL.TestCases = DALFactory.TestCases.Create()


    ''' <summary>
    ''' Looks up the cache under this class's own key and, if it is absent, creates it from the
    ''' "Cache_TestCases" section and stores it, so every call in one transaction session shares one
    ''' cache.
    ''' </summary>
    Private ReadOnly Property cacheForGID(ByVal session As ESSession) As Caches.IDAL.Caches
        Get
            Dim localcache As IAnyCache = session.GetLocalCache(CacheScope.TransactionSession)
            cacheForGID = CType(localcache.GetFromCache(cacheKeyForGID),  Caches.IDAL.Caches) 
            If cacheForGID Is Nothing Then
                cacheForGID = CType(localcache.SetInCache(cacheKeyForGID, Caches.Factory.Caches.Create("Tests.xml", "Cache_TestCases")), Caches.IDAL.Caches)
            End If
        End Get
    End Property

    Public Function Read(ByVal session As Platform.ESSession, ByVal testCaseGID As System.Guid) As BE.TestCases Implements ICAL.TestCases.Read
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = testCaseGID.ToString()
        SyncLock Me
            ' Contains is checked first, so the data layer is reached once per GID for as long as
            ' the entry stays cached.
            If cache.Contains(key) Then
                Return CType(cache.Item(key), BE.TestCases)

            End If
            Return CType(cache.Add(key, dal.Read(session, testCaseGID)), BE.TestCases)

        End SyncLock
    End Function

    Public Sub Save(ByVal session As Platform.ESSession, ByVal testCaseDataSet As BE.TestCases) Implements ICAL.TestCases.Save
        ' Handles only a data set with exactly one test-case row, whose GID names the entry to
        ' evict; any other row count leaves both the cache and the store untouched.
        If testCaseDataSet._TestCases.Rows.Count = 1 Then
            Dim _dsRow As BE.TestCases.TestCasesRow = CType(testCaseDataSet._TestCases.Rows(0), BE.TestCases.TestCasesRow)
            Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
            Dim key As String = _dsRow.GID.ToString()
            SyncLock Me
                cache.Remove(key)
                dal.Save(session, testCaseDataSet)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Namespace-aware Save with the same single-row rule and eviction; the namespace name goes
    ''' only to the data layer.
    ''' </summary>
    Public Sub Save(ByVal session As Platform.ESSession, ByVal testCaseDataSet As BE.TestCases, ByVal namespaceName As String) Implements ICAL.TestCases.Save
        If testCaseDataSet._TestCases.Rows.Count = 1 Then
            Dim _dsRow As BE.TestCases.TestCasesRow = CType(testCaseDataSet._TestCases.Rows(0), BE.TestCases.TestCasesRow)
            Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
            Dim key As String = _dsRow.GID.ToString()
            SyncLock Me
                cache.Remove(key)
                dal.Save(session, testCaseDataSet, namespaceName)
            End SyncLock
        End If
    End Sub

    Public Function ReadAll(ByVal session As Platform.ESSession) As BE.TestCases Implements ICAL.TestCases.ReadAll
        Return TestCases.dal.ReadAll(session)
    End Function

    Public Function ReadAll(session As ESSession, nameSpaceName As String) As BE.TestCases Implements ICAL.TestCases.ReadAll
        Return dal.ReadAll(session, nameSpaceName)
    End Function


    Public Function ReadAllForExport(session As ESSession) As BE.TestCases Implements ICAL.TestCases.ReadAllForExport
        Return dal.ReadAllForExport(session)
    End Function

    ''' <summary>
    ''' Evicts first and then deletes, so even if the delete fails, the next Read goes back to the
    ''' data layer.
    ''' </summary>
    Public Sub Delete(session As ESSession, testCaseGID As System.Guid) Implements ICAL.TestCases.Delete
        Dim cache As Caches.IDAL.Caches = Me.cacheForGID(session)
        Dim key As String = testCaseGID.ToString()
        SyncLock Me
                cache.Remove(key)
                dal.Delete(session, testCaseGID)
            End SyncLock
    End Sub

    ''' <summary>
    ''' The cache is keyed only by GID, so name and description lookups go to the data layer each
    ''' time.
    ''' </summary>
    Public Function ReadByName(session As ESSession, name As String) As BE.TestCases Implements ICAL.TestCases.ReadByName
        Return dal.ReadByName(session, name)
    End Function

    Public Function ReadByDescription(session As ESSession, description As String) As BE.TestCases Implements ICAL.TestCases.ReadByDescription
        Return dal.ReadByDescription(session, description)
    End Function

End Class
