' Stand-in for Enterprise Library's Caching block (Microsoft.Practices.EnterpriseLibrary.Caching):
' CacheFactory.GetCacheManager and the CacheManager members the program calls, kept in the
' framework's System.Runtime.Caching.MemoryCache. Items stay until removed or flushed.
Imports System.Collections.Concurrent
Imports System.Runtime.Caching

Namespace Microsoft.Practices.EnterpriseLibrary.Caching

    Public NotInheritable Class CacheFactory
        Private Shared ReadOnly Managers As New ConcurrentDictionary(Of String, CacheManager)

        Private Sub New()
        End Sub

        ''' <summary>One cache per name, shared by every caller.</summary>
        Public Shared Function GetCacheManager(cacheManagerName As String) As CacheManager
            Return Managers.GetOrAdd(cacheManagerName, Function(name) New CacheManager(name))
        End Function
    End Class

    Public Class CacheManager
        Private ReadOnly m_Cache As MemoryCache

        Friend Sub New(name As String)
            m_Cache = New MemoryCache(name)
        End Sub

        ''' <summary>Adds the item or replaces the one under the same key; Nothing (a company
        ''' without a logo) leaves the key out, so the next call asks again.</summary>
        Public Sub Add(key As String, value As Object)
            If value Is Nothing Then
                m_Cache.Remove(key)
            Else
                m_Cache.Set(key, value, ObjectCache.InfiniteAbsoluteExpiration)
            End If
        End Sub

        Public Function Contains(key As String) As Boolean
            Return m_Cache.Contains(key)
        End Function

        ''' <summary>The item under key, or Nothing.</summary>
        Public Function GetData(key As String) As Object
            Return m_Cache.Get(key)
        End Function

        Public Sub Remove(key As String)
            m_Cache.Remove(key)
        End Sub

        ''' <summary>Removes every item.</summary>
        Public Sub Flush()
            For Each key As String In m_Cache.Select(Function(item) item.Key).ToList()
                m_Cache.Remove(key)
            Next
        End Sub
    End Class

End Namespace
