''' <summary>
''' Tests that change what the whole process shares, the service's address and the time zone,
''' so they run alone, after the others.
''' </summary>
<CollectionDefinition("Alone", DisableParallelization:=True)>
Public Class Alone
End Class

<Collection("Alone")>
Public Class AloneTests

    <Fact>
    Public Sub NoAnswerIsAFailure()
        ' Signs in one client fully and creates a token on a second before the address changes, so
        ' that only the later calls meet the unanswered address.
        Dim fb As FacebookRestClient = SignedInClient(), signingIn As FacebookRestClient = NewClient(Secret)
        Dim token As String = signingIn.authCreateToken()
        ' Nothing is expected to answer on port 1. Each call after this must report failure by
        ' returning False, because a thrown exception would fail the test.
        Global.FBAppSample.My.MySettings.Default("ServerURL") = "localhost:1/restserver.php"
        Try
            Assert.False(signingIn.authGetSession(token))
            Assert.False(signingIn.LoggedIn)
            Assert.False(fb.notificationsGet(New FacebookRestClient.Statistics))
        Finally
            ' The shared setting is put back even when an assert fails, because every other test
            ' class reads it.
            Global.FBAppSample.My.MySettings.Default("ServerURL") = ServerURL
        End Try
    End Sub

    <Fact>
    Public Sub ASessionThatNeverExpiresIsInfiniteOutsideUtc()
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "America/New_York")
        ' TimeZoneInfo caches the local zone, so clearing it lets the new TZ value be read.
        TimeZoneInfo.ClearCachedData()
        Try
            Assert.True(SignedInClient().InfiniteSession)
        Finally
            ' Restores the previous value; if there was none, a Nothing value removes the
            ' variable.
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

End Class
