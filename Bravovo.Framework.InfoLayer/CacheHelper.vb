''' <summary>
''' Keeps tables, pages and code modules in the Collection passed in, keyed by instance and name.
''' Globals.Settings("MAXCACHEOBJECTS") caps each Collection: the oldest entry goes first.
''' </summary>
Public NotInheritable Class CacheHelper

    Private Sub New()
    End Sub

    Public Shared Function CheckCacheForTable(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection) As TableInfo
        ' Returns Nothing on a miss. Tables, pages and code modules share one key form,
        ' instance|name, so if another kind was stored under the same name in this Collection,
        ' this cast throws InvalidCastException.
        Return CType(Check(instance_, name_, cache_), TableInfo)
    End Function

    Public Shared Sub AddTableToCache(ByVal instance_ As String, ByVal table_ As TableInfo, ByVal cache_ As Collection)
        Add(instance_, table_.Name, table_, cache_)
    End Sub

    Public Shared Sub RemoveTableFromCache(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection)
        Remove(instance_, name_, cache_)
    End Sub

    Public Shared Function CheckCacheForPage(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection) As PageInfo
        Return CType(Check(instance_, name_, cache_), PageInfo)
    End Function

    Public Shared Sub AddPageToCache(ByVal instance_ As String, ByVal page_ As PageInfo, ByVal cache_ As Collection)
        Add(instance_, page_.Name, page_, cache_)
    End Sub

    Public Shared Sub RemovePageFromCache(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection)
        Remove(instance_, name_, cache_)
    End Sub

    Public Shared Function CheckCacheForCodeModule(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection) As CodeModuleInfo
        Return CType(Check(instance_, name_, cache_), CodeModuleInfo)
    End Function

    Public Shared Sub AddCodeModuleToCache(ByVal instance_ As String, ByVal module_ As CodeModuleInfo, ByVal cache_ As Collection)
        Add(instance_, module_.Name, module_, cache_)
    End Sub

    Public Shared Sub RemoveCodeModuleFromCache(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection)
        Remove(instance_, name_, cache_)
    End Sub

    Private Shared Function Check(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection) As Object
        ' Every access locks the Collection itself, so callers sharing one Collection see whole
        ' reads and writes; a Nothing cache_ throws here, unlike in Remove.
        SyncLock cache_
            ' Collection keys are compared without regard to case: instance "Demo" with name
            ' "Customer" gives "Demo|Customer", which also matches "demo|customer".
            If cache_.Contains(instance_ & "|" & name_) Then Return cache_(instance_ & "|" & name_)
        End SyncLock
        Return Nothing
    End Function

    Private Shared Sub Add(ByVal instance_ As String, ByVal name_ As String, ByVal obj_ As Object, ByVal cache_ As Collection)
        SyncLock cache_
            ' Removing an existing entry first avoids the duplicate-key error of Collection.Add
            ' and moves the replaced object to the newest position; a lookup in Check does not
            ' move it, so eviction follows insertion order, not use.
            If cache_.Contains(instance_ & "|" & name_) Then cache_.Remove(instance_ & "|" & name_)
            If Settings.Contains("MAXCACHEOBJECTS") Then
                ' Position 1 is the oldest insertion. With MAXCACHEOBJECTS 3 and three entries,
                ' one is removed and the new one makes three again. The Count > 0 test ends the
                ' loop when the cap is 0 or less, so one entry is still kept.
                Do While cache_.Count > 0 AndAlso cache_.Count >= CInt(Settings("MAXCACHEOBJECTS"))
                    cache_.Remove(1)
                Loop
            End If
            cache_.Add(obj_, instance_ & "|" & name_)
        End SyncLock
    End Sub

    Private Shared Sub Remove(ByVal instance_ As String, ByVal name_ As String, ByVal cache_ As Collection)
        ' A missing cache is ignored instead of being locked.
        If cache_ Is Nothing Then Return
        SyncLock cache_
            If cache_.Contains(instance_ & "|" & name_) Then cache_.Remove(instance_ & "|" & name_)
        End SyncLock
    End Sub

End Class
