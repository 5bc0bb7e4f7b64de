''' <summary>
''' Checks signing in. A token yields the logon address but no session until authGetSession is
''' called, and a kept SessionInformation restores a signed-in client without a new token.
''' </summary>
Public Class SignInTests

    <Fact>
    Public Sub SignsInWithATokenAndItsSession()
        Dim fb As FacebookRestClient = NewClient(Secret)
        Dim token As String = fb.authCreateToken()
        ' Tokens are expected to be 32 characters long, and in the logon address the token is
        ' followed by a further parameter.
        Assert.Equal(32, token.Length)
        Assert.Contains("auth_token=" & token & "&", fb.UserLogonURL)
        Assert.False(fb.LoggedIn)

        Assert.True(fb.authGetSession())
        Assert.True(fb.LoggedIn)
        Assert.Equal("100001", fb.CurrentUserID)
        Assert.NotEqual("", fb.SessionKey)
    End Sub

    <Fact>
    Public Sub RestoresAKeptSession()
        Dim kept As FacebookRestClient.SessionInformation = SignedInClient().CurrentSession
        Dim fb As New FacebookRestClient(APIKey, Secret, kept)
        Assert.True(fb.LoggedIn)
        Assert.Equal("100001", fb.CurrentUserID)
        Dim friends() As String = Nothing
        Assert.Equal(3, fb.friendsGet(friends))
    End Sub

End Class
