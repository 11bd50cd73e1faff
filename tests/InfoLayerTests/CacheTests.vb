''' <summary>
''' Checks the cache helpers against a plain Collection. A table is found only under the instance
''' key it was added with, and adding the same name again replaces the entry. Removing it leaves the
''' collection empty. The page half sets MAXCACHEOBJECTS to 2 inside Try/Finally, so the cap is
''' removed afterwards and does not reach other tests.
''' </summary>
Public Class CacheTests

    <Fact>
    Public Sub HitMissRemoveAndCap()
        Dim cache As New Collection
        Dim a As New TableInfo With {.Name = "A"}
        CacheHelper.AddTableToCache("i1", a, cache)
        Assert.Same(a, CacheHelper.CheckCacheForTable("i1", "A", cache))
        Assert.Null(CacheHelper.CheckCacheForTable("i2", "A", cache))
        Dim a2 As New TableInfo With {.Name = "A"}
        CacheHelper.AddTableToCache("i1", a2, cache)
        Assert.Same(a2, CacheHelper.CheckCacheForTable("i1", "A", cache))
        CacheHelper.RemoveTableFromCache("i1", "A", cache)
        Assert.Null(CacheHelper.CheckCacheForTable("i1", "A", cache))
        Assert.Equal(0, cache.Count)

        Settings.Add("2", "MAXCACHEOBJECTS")
        Try
            For Each n As String In {"A", "B", "C"}
                CacheHelper.AddPageToCache("i1", New PageInfo With {.Name = n}, cache)
            Next
            ' With the cap at 2, adding A, B and C leaves two entries: the first-added page A is
            ' the one dropped, and C is still found.
            Assert.Equal(2, cache.Count)
            Assert.Null(CacheHelper.CheckCacheForPage("i1", "A", cache))
            Assert.Equal("C", CacheHelper.CheckCacheForPage("i1", "C", cache).Name)
        Finally
            Settings.Remove("MAXCACHEOBJECTS")
        End Try
    End Sub

End Class
