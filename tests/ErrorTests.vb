''' <summary>
''' Checks how the client reports failures. By default they are exceptions; with structured
''' exceptions off they become flags and empty results; before sign-in calls return nothing without
''' raising an error. One test also expects friend lists of unequal length to give no relations.
''' </summary>
Public Class ErrorTests

    <Fact>
    Public Sub AWrongSecretIsReportedAsAnError()
        ' A secret other than the application's makes the service reject the signed call with
        ' error code 104.
        Dim fb As FacebookRestClient = NewClient("00000000000000000000000000000000")
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() fb.authCreateToken())
        Assert.Contains("facebook.auth.createToken", ex.Message)
        Assert.Contains("The error code returned was 104.", ex.Message)

        ' With structured exceptions off, the same failure returns an empty token and leaves the
        ' failing function and the error number on the client.
        fb.UseStructuredExceptions = False
        Assert.Equal("", fb.authCreateToken())
        Assert.True(fb.ErrorReturned)
        Assert.Equal("facebook.auth.createToken", fb.LastErrorFunction)
        Assert.Equal(104, fb.LastErrorNumber)
    End Sub

    <Fact>
    Public Sub AFailedQueryComesBackAsTheErrorReply()
        Dim fb As FacebookRestClient = SignedInClient()
        fb.UseStructuredExceptions = False
        Assert.Contains("<error_code>601</error_code>", fb.fqlQuery("DELETE FROM user"))
        Assert.True(fb.ErrorReturned)
    End Sub

    <Fact>
    Public Sub CallsBeforeSignInReturnNothing()
        Dim fb As FacebookRestClient = NewClient(Secret), friends() As String = Nothing
        Assert.Equal(0, fb.friendsGet(friends))
        Assert.False(fb.usersGetInfo("100001", New FacebookRestClient.FacebookProfile))
        Assert.False(fb.ErrorReturned)
    End Sub

    <Fact>
    Public Sub FriendListsOfDifferentLengthsGiveNoRelations()
        Dim first() As String = {"100001", "100002"}, second() As String = {"100003"}
        Dim relations() As FacebookRestClient.FriendRelation = Nothing
        Assert.Equal(0, SignedInClient().friendsAreFriends(first, second, relations))
    End Sub

End Class
