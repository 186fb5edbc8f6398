Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Xunit
Imports valrevio

' The shared lookups serve reference lists from the "Attributes" cache; the service is asked only
' on a miss. A cached empty list is taken as stale and clears the whole cache.
Public Class AttributeCacheTests

    <Fact>
    Public Sub LookupServesTheCachedListAndAnEmptyOneFlushesTheCache()
        Dim cache As CacheManager = CacheFactory.GetCacheManager("Attributes")
        Dim codes As New DataTable
        codes.Columns.Add("Code")
        codes.Rows.Add("V20")
        cache.Add("dtTaxCodes", codes)
        Assert.Same(codes, AttributeCache.TaxCodes())

        cache.Add("dtTaxLocations", New DataTable)
        Assert.Equal(0, AttributeCache.TaxLocations().Rows.Count)
        Assert.False(cache.Contains("dtTaxCodes"))
        Assert.False(cache.Contains("dtTaxLocations"))
    End Sub

End Class
