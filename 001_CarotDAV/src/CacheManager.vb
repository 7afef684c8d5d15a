Imports Valrador.Fs

''' <summary>
''' Passes each call on to the FsBase method of the same name. Lookups may be answered from a cache
''' of ResourceInfo kept by URI; every change made through it updates the cache and raises
''' ResourceChanged, on the calling thread.
''' </summary>
Public Class CacheManager

    Public Event ResourceChanged As EventHandler(Of ResourceChangedEventArgs)

    ''' <summary>
    ''' Guards both dictionaries. Every read and write of pInfos or pEntries takes it, and OnChanged
    ''' raises ResourceChanged only after it has been released.
    ''' </summary>
    Private pLock As New Object
    ''' <summary>
    ''' ResourceInfo keyed by the AbsoluteUri of its Id. It is filled by every lookup and by
    ''' OnChanged.
    ''' </summary>
    Private pInfos As New Dictionary(Of String, ResourceInfo)
    ''' <summary>
    ''' Listings keyed by the AbsoluteUri of the collection's Id, as FsBase.GetEntries returns them,
    ''' without the collection itself.
    ''' </summary>
    Private pEntries As New Dictionary(Of String, ResourceInfo())

    ''' <summary>
    ''' Keys compare as the full absolute URI text, ordinally. A resource spelled with and without a
    ''' trailing slash therefore has two keys.
    ''' </summary>
    Private Shared Function Key(ByVal u As Uri) As String
        Return u.AbsoluteUri
    End Function

    Public Sub Clear()
        SyncLock pLock
            pInfos.Clear()
            pEntries.Clear()
        End SyncLock
    End Sub

    Private Sub StoreInfo(ByVal ri As ResourceInfo)
        ' A null result, or one without an Id, has no key, so it is left out of the cache.
        If ri Is Nothing OrElse ri.Id Is Nothing Then Exit Sub
        SyncLock pLock
            pInfos(Key(ri.Id.Uri)) = ri
        End SyncLock
    End Sub

    Private Sub StoreEntries(ByVal id As ResourceId, ByVal ris() As ResourceInfo)
        SyncLock pLock
            ' A new listing replaces the old one whole. Each entry is also stored on its own, so a
            ' later GetInfo for a child is answered from the cache.
            pEntries(Key(id.Uri)) = ris
            For Each ri As ResourceInfo In ris
                If ri.Id IsNot Nothing Then pInfos(Key(ri.Id.Uri)) = ri
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forgets the resource, everything under it, and the listing of its parent.
    ''' </summary>
    Private Sub Forget(ByVal u As Uri)
        Dim k As String = Key(UriUtil.RemoveLastSlash(u))
        SyncLock pLock
            For Each d As IDictionary In New IDictionary() {pInfos, pEntries}
                ' Keys are collected first and removed afterwards, because removing from a
                ' Dictionary while enumerating it throws.
                Dim keys As New List(Of String)
                For Each s As String In d.Keys
                    If s = k OrElse s.StartsWith(k & "/", StringComparison.Ordinal) Then keys.Add(s)
                Next
                For Each s As String In keys
                    d.Remove(s)
                Next
            Next
            ' The parent's listing still contains the changed resource, so it is dropped as well.
            ' A root has no parent.
            If Not UriUtil.IsRoot(u) Then
                pEntries.Remove(Key(UriUtil.GetParent(u)))
            End If
        End SyncLock
    End Sub

    Private Sub OnChanged(ByVal re As ReturnedInfo, ByVal type As ResourceChangedEventArgs.ChangeType)
        If re Is Nothing Then Exit Sub
        ' The result may be a full ResourceInfo or only a ResourceId, and the id is taken from
        ' either.
        Dim ri As ResourceInfo = TryCast(re, ResourceInfo)
        Dim id As ResourceId = If(ri Is Nothing, TryCast(re, ResourceId), ri.Id)
        ' Old entries at that URI and below are forgotten first. A created or updated resource
        ' then replaces them, and a deleted one leaves nothing behind.
        If id IsNot Nothing Then Forget(id.Uri)
        ' After a delete nothing is stored. A bare ResourceId stores nothing either, since ri is
        ' Nothing and StoreInfo exits.
        If type <> ResourceChangedEventArgs.ChangeType.Delete Then StoreInfo(ri)
        RaiseEvent ResourceChanged(Me, New ResourceChangedEventArgs(re, type))
    End Sub

#Region "GetInfo/GetEntries"
    Public Function GetInfo(ByVal fs As FsBase, ByVal id As ResourceId, ByVal enablecache As Boolean) As ResourceInfo
        ' With enablecache False the cache is not read, but the fresh result still replaces the
        ' cached one.
        If enablecache Then
            SyncLock pLock
                ' A Return inside SyncLock releases the lock on the way out.
                If pInfos.ContainsKey(Key(id.Uri)) Then Return pInfos(Key(id.Uri))
            End SyncLock
        End If
        Dim ri As ResourceInfo = fs.GetInfo(id)
        StoreInfo(ri)
        Return ri
    End Function

    Public Function GetInfo(ByVal fs As FsBase, ByVal parentid As ResourceId, ByVal name As String, ByVal enablecache As Boolean) As ResourceInfo
        If enablecache Then
            SyncLock pLock
                ' The name is tried as given and then with a trailing slash, so that a collection
                ' whose Id ends in a slash is also found.
                Dim k As String = Key(UriUtil.CombineName(parentid.Uri, name))
                If pInfos.ContainsKey(k) Then Return pInfos(k)
                If pInfos.ContainsKey(k & "/") Then Return pInfos(k & "/")
            End SyncLock
        End If
        Dim ri As ResourceInfo = fs.GetInfo(parentid, name)
        StoreInfo(ri)
        Return ri
    End Function

    Public Function GetEntries(ByVal fs As FsBase, ByVal id As ResourceId, ByVal enablecache As Boolean) As ResourceInfo()
        If enablecache Then
            SyncLock pLock
                If pEntries.ContainsKey(Key(id.Uri)) Then Return pEntries(Key(id.Uri))
            End SyncLock
        End If
        Dim ris() As ResourceInfo = fs.GetEntries(id)
        StoreEntries(id, ris)
        Return ris
    End Function

    ''' <summary>
    ''' The resource first, then its entries when it is a collection, as FsBase returns them.
    ''' </summary>
    Private Function FromCache(ByVal u As Uri) As ResourceInfo()
        SyncLock pLock
            ' A partial hit returns Nothing, so the caller asks FsBase for everything. A
            ' collection counts as cached only when its listing is cached too.
            If Not pInfos.ContainsKey(Key(u)) Then Return Nothing
            Dim ri As ResourceInfo = pInfos(Key(u))
            If Not ri.IsCollection Then Return New ResourceInfo() {ri}
            If Not pEntries.ContainsKey(Key(ri.Id.Uri)) Then Return Nothing
            Dim r As New List(Of ResourceInfo)
            r.Add(ri)
            r.AddRange(pEntries(Key(ri.Id.Uri)))
            Return r.ToArray
        End SyncLock
    End Function

    Private Function StoreInfoAndEntries(ByVal ris() As ResourceInfo) As ResourceInfo()
        ' A null or empty result is returned unchanged and stores nothing.
        If ris IsNot Nothing AndAlso ris.Length > 0 Then
            StoreInfo(ris(0))
            If ris(0).IsCollection Then
                ' Index 0 is the resource and the rest are its entries. With 4 elements, ens gets
                ' 3, copied from index 1. With 1 element, ens(-1) is an empty array, which caches
                ' an empty listing.
                Dim ens(ris.Length - 2) As ResourceInfo
                Array.Copy(ris, 1, ens, 0, ens.Length)
                StoreEntries(ris(0).Id, ens)
            End If
        End If
        Return ris
    End Function

    Public Function GetInfoAndEntries(ByVal fs As FsBase, ByVal targeturi As Uri, ByVal enablecache As Boolean) As ResourceInfo()
        If enablecache Then
            Dim r() As ResourceInfo = FromCache(targeturi)
            ' Trying the URI again with a trailing slash lets a collection that was reached
            ' without its slash still hit.
            If r Is Nothing Then r = FromCache(UriUtil.AddLastSlash(targeturi))
            If r IsNot Nothing Then Return r
        End If
        Return StoreInfoAndEntries(fs.GetInfoAndEntries(targeturi))
    End Function

    Public Function GetInfoAndEntries(ByVal fs As FsBase, ByVal id As ResourceId, ByVal enablecache As Boolean) As ResourceInfo()
        If enablecache Then
            Dim r() As ResourceInfo = FromCache(id.Uri)
            If r IsNot Nothing Then Return r
        End If
        Return StoreInfoAndEntries(fs.GetInfoAndEntries(id))
    End Function

    Public Function GetParentInfoAndEntries(ByVal fs As FsBase, ByVal childid As ResourceId, ByVal enablecache As Boolean) As ResourceInfo()
        ' A root has no parent to look up, so it always goes to FsBase.
        If enablecache AndAlso Not UriUtil.IsRoot(childid.Uri) Then
            Dim r() As ResourceInfo = FromCache(UriUtil.GetParent(childid.Uri))
            If r IsNot Nothing Then Return r
        End If
        Return StoreInfoAndEntries(fs.GetParentInfoAndEntries(childid))
    End Function
#End Region

#Region "Operations"
    Public Function CreateCollection(ByVal fs As FsBase, ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
        Dim r As ReturnedInfo = fs.CreateCollection(parentid, name)
        ' OnChanged drops the parent's listing, so the next GetEntries of the parent includes the
        ' new collection.
        OnChanged(r, ResourceChangedEventArgs.ChangeType.Create)
        Return r
    End Function

    Public Sub Delete(ByVal fs As FsBase, ByVal id As ResourceId)
        fs.Delete(id)
        ' The change is recorded only after fs.Delete returns. If it throws, the cache is kept and
        ' no event is raised.
        OnChanged(id, ResourceChangedEventArgs.ChangeType.Delete)
    End Sub

    Public Function Move(ByVal fs As FsBase, ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Dim r As ReturnedInfo = fs.Move(id, newparentid, newname, overwrite)
        ' The old location is forgotten first, together with its subtree and its parent's listing,
        ' and then the result is recorded as created. Handlers therefore get a Delete followed by
        ' a Create.
        OnChanged(id, ResourceChangedEventArgs.ChangeType.Delete)
        OnChanged(r, ResourceChangedEventArgs.ChangeType.Create)
        Return r
    End Function

    Public Function Copy(ByVal fs As FsBase, ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
        Dim r As ReturnedInfo = fs.Copy(id, newparentid, newname, overwrite)
        ' The source is unchanged by a copy, so only the destination is recorded.
        OnChanged(r, ResourceChangedEventArgs.ChangeType.Create)
        Return r
    End Function

    Public Function SetResourceInfo(ByVal fs As FsBase, ByVal info As ResourceInfo, ByVal original As ResourceInfo) As ReturnedInfo
        Dim r As ReturnedInfo = fs.SetResourceInfo(info, original)
        OnChanged(r, ResourceChangedEventArgs.ChangeType.PropertyUpdate)
        Return r
    End Function

    Public Function SetProperties(ByVal fs As FsBase, ByVal id As ResourceId, ByVal prop As ResourceProperties) As ReturnedInfo
        Dim r As ReturnedInfo = fs.SetProperties(id, prop)
        OnChanged(r, ResourceChangedEventArgs.ChangeType.PropertyUpdate)
        Return r
    End Function

    Public Function OpenRead(ByVal fs As FsBase, ByVal targeturi As Uri) As System.IO.Stream
        ' Reads and opened writes pass straight through and leave the cache alone. A write is
        ' recorded only when CloseWrite ends it.
        Return fs.OpenRead(targeturi)
    End Function

    Public Function OpenRead(ByVal fs As FsBase, ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
        Return fs.OpenRead(id, start, length)
    End Function

    Public Function OpenWrite(ByVal fs As FsBase, ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
        Return fs.OpenWrite(parentid, name, length, prop)
    End Function

    Public Function OpenWriteOver(ByVal fs As FsBase, ByVal id As ResourceId, ByVal length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
        Return fs.OpenWriteOver(id, length, prop)
    End Function

    Public Function OpenWriteResume(ByVal fs As FsBase, ByVal id As ResourceId, ByRef start As Long, ByRef length As Long, ByVal prop As ResourceProperties) As System.IO.Stream
        Return fs.OpenWriteResume(id, start, length, prop)
    End Function

    ''' <summary>
    ''' Ends a write started by OpenWrite*; the written resource is reported as created.
    ''' </summary>
    Public Function CloseWrite(ByVal fs As FsBase, ByVal st As System.IO.Stream) As ReturnedInfo
        Dim r As ReturnedInfo = fs.CloseWrite(st)
        OnChanged(r, ResourceChangedEventArgs.ChangeType.Create)
        Return r
    End Function
#End Region

End Class
