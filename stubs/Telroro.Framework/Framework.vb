' Stand-in for Telroro.Framework, the maker's framework, which can't be had here. It holds only the
' members that the Tests CAL calls: a session with its local caches, and keyed in-memory caches
' made from the entries of an XML file beside the program.

Namespace Platform

    Public Class ESSession

        Private ReadOnly localCaches As New Concurrent.ConcurrentDictionary(Of Caches.CacheScope, Caches.IAnyCache)

        ''' <summary>
        ''' Returns this session's cache for the scope, made on first use.
        ''' </summary>
        Public Function GetLocalCache(ByVal scope As Caches.CacheScope) As Caches.IAnyCache
            Return localCaches.GetOrAdd(scope, Function(key) New Caches.KeyedCache())
        End Function

    End Class

End Namespace

Namespace Caches

    Public Enum CacheScope
        TransactionSession
    End Enum

    Public Interface IAnyCache
        Function GetFromCache(ByVal key As String) As Object
        Function SetInCache(ByVal key As String, ByVal value As Object) As Object
    End Interface

    ''' <summary>
    ''' A dictionary-backed cache that serves both cache interfaces.
    ''' </summary>
    Public Class KeyedCache
        Implements IAnyCache, IDAL.Caches

        Private ReadOnly entries As New Concurrent.ConcurrentDictionary(Of String, Object)

        Public Function GetFromCache(ByVal key As String) As Object Implements IAnyCache.GetFromCache
            Dim value As Object = Nothing
            entries.TryGetValue(key, value)
            Return value
        End Function

        Public Function SetInCache(ByVal key As String, ByVal value As Object) As Object Implements IAnyCache.SetInCache
            Return Add(key, value)
        End Function

        Public Function Contains(ByVal key As String) As Boolean Implements IDAL.Caches.Contains
            Return entries.ContainsKey(key)
        End Function

        Public Function Item(ByVal key As String) As Object Implements IDAL.Caches.Item
            Return entries(key)
        End Function

        Public Function Add(ByVal key As String, ByVal value As Object) As Object Implements IDAL.Caches.Add
            entries(key) = value
            Return value
        End Function

        Public Sub Remove(ByVal key As String) Implements IDAL.Caches.Remove
            Dim value As Object = Nothing
            entries.TryRemove(key, value)
        End Sub

    End Class

    Namespace IDAL

        Public Interface Caches
            Function Contains(ByVal key As String) As Boolean
            Function Item(ByVal key As String) As Object
            Function Add(ByVal key As String, ByVal value As Object) As Object
            Sub Remove(ByVal key As String)
        End Interface

    End Namespace

    Namespace Factory

        Public Class Caches

            ''' <summary>
            ''' Makes a new in-memory cache for an entry of the XML file of that name beside the
            ''' program; fails when the file has no such entry.
            ''' </summary>
            Public Shared Function Create(ByVal fileName As String, ByVal entryName As String) As IDAL.Caches
                Dim document As XDocument = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, fileName))
                If document.Root.Element(entryName) Is Nothing Then
                    Throw New KeyNotFoundException(fileName & " has no entry " & entryName & ".")
                End If
                Return New KeyedCache()
            End Function

        End Class

    End Namespace

End Namespace
