''' <summary>
''' Checks album listing, the photosGet overloads by owner and by album, and the decoding of old
''' ids, all against the service's fixed data.
''' </summary>
Public Class PhotoTests

    <Fact>
    Public Sub ListsAlbumsWithTheirSizes()
        Dim albums() As FacebookRestClient.PhotoAlbum = Nothing
        Assert.Equal(2, SignedInClient().photosGetAlbums("100001", albums))
        Assert.Equal("Coast Ride", albums(0).Name)
        Assert.Equal(2, albums(0).Size)
        Assert.Equal(1, albums(1).Size)
        Assert.Equal(ProfileTests.FromUnix(1764500000), albums(0).Modified)
    End Sub

    <Fact>
    Public Sub GetsPhotosInEachForm()
        Dim fb As FacebookRestClient = SignedInClient(), photos() As FacebookRestClient.Photo = Nothing

        Assert.Equal(3, fb.photosGet("100001", photos))
        Assert.Equal("500004", photos(2).PID)
        ' Links and image sources come back as full addresses on the service's host.
        Assert.Equal("https://localhost:8443/photo?pid=500001&id=100001", photos(0).Link)
        Assert.Equal("https://localhost:8443/pic/500001.png?s=t&v=1", photos(0).SmallSource)

        Dim ids() As String = {"500002"}
        Assert.Equal(1, fb.photosGet("400001", ids, photos))
        Assert.Equal("Lighthouse", photos(0).Caption)
        ' Passing Nothing for the id list returns every photo in the album, two here.
        Assert.Equal(2, fb.photosGet("400001", Nothing, photos))
    End Sub

    <Fact>
    Public Sub DecodesTheIDsItKnows()
        Dim old() As String = {"5501", "9999", "5504"}, mappings() As FacebookRestClient.UpdateIDMapping = Nothing
        ' Only two of the three old ids are known. The unknown 9999 is left out, so the second
        ' mapping is the one for 5504.
        Assert.Equal(2, SignedInClient().updateDecodeIDs(old, mappings))
        Assert.Equal("5504", mappings(1).OldID)
        Assert.Equal("100004", mappings(1).NewID)
    End Sub

End Class
