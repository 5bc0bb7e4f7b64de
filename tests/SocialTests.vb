''' <summary>
''' Checks the social calls against the service's fixed data: friends and those who use the
''' application, single and paired friendship tests, group lookups in each form, merged group roles
''' and notification counts.
''' </summary>
Public Class SocialTests

    <Fact>
    Public Sub ListsFriendsAndFriendsWhoUseTheApplication()
        Dim fb As FacebookRestClient = SignedInClient(), friends() As String = Nothing
        Assert.Equal(3, fb.friendsGet(friends))
        ' xUnit compares arrays element by element, so order matters as well as content.
        Assert.Equal({"100002", "100003", "100004"}, friends)
        Assert.Equal(2, fb.friendsGetAppUsers(friends))
        Assert.Equal({"100002", "100004"}, friends)
    End Sub

    <Fact>
    Public Sub TellsWhetherUsersAreFriends()
        Dim fb As FacebookRestClient = SignedInClient()
        Assert.True(fb.friendsAreFriends("100002", "100003"))

        Dim first() As String = {"100001", "100003"}, second() As String = {"100005", "100002"}
        Dim relations() As FacebookRestClient.FriendRelation = Nothing
        ' Pairs are formed index by index: 100001 with 100005, then 100003 with 100002.
        Assert.Equal(2, fb.friendsAreFriends(first, second, relations))
        Assert.False(relations(0).AreFriends)
        Assert.True(relations(1).AreFriends)
        Assert.Equal("100003", relations(1).UserID1)
        Assert.Equal("100002", relations(1).UserID2)
    End Sub

    <Fact>
    Public Sub GetsGroupsInEachForm()
        Dim fb As FacebookRestClient = SignedInClient(), groups() As FacebookRestClient.FacebookGroup = Nothing

        Assert.Equal(1, fb.groupsGet(groups))
        Assert.Equal("Portland Cyclists", groups(0).Name)
        Assert.Equal("5 Bridge Ave", groups(0).Venue.Street)
        ' Without a user id, the signed-in user's groups are returned; with 100002, that user's
        ' groups are returned.
        Assert.Equal(2, fb.groupsGet("100002", groups))

        Dim one As New FacebookRestClient.FacebookGroup
        Assert.True(fb.groupsGet("300002", one))
        Assert.Equal("Room 4", one.Office)

        Dim ids() As String = {"300001", "300002"}
        Assert.Equal(2, fb.groupsGet(ids, groups))
        Assert.Equal("300002", groups(1).GID)
    End Sub

    <Fact>
    Public Sub MergesTheRolesOfAGroup()
        Dim members() As FacebookRestClient.GroupMembership = Nothing
        ' A user appears once per role, so 100001 counts as both member and officer, giving six
        ' entries for four users.
        Assert.Equal(6, SignedInClient().groupGetMembers("300001", members))
        Assert.Equal("100001:Member 100002:Member 100003:Member 100001:Officer 100002:Admin 100004:NotReplied",
                     Listed(members, Function(m) m.UserID & ":" & m.MembershipType.ToString()))
    End Sub

    <Fact>
    Public Sub GetsNotifications()
        Dim stats As New FacebookRestClient.Statistics
        Assert.True(SignedInClient().notificationsGet(stats))
        Assert.Equal(3, stats.UnreadMessages)
        ' Times in the notifications are Unix seconds converted to local time, as everywhere else.
        Assert.Equal(ProfileTests.FromUnix(1765700000), stats.LastMessageTime)
        Assert.Equal(1, stats.UnreadPokes)
        Assert.Equal(2, stats.UnreadShares)
        Assert.Equal(ProfileTests.FromUnix(1765550000), stats.LastShareTime)
        ' Friend requests and group and event invites come back as arrays of ids.
        Assert.Equal({"100005"}, stats.FriendRequests)
        Assert.Equal({"300002"}, stats.GroupInvites)
        Assert.Equal({"200003"}, stats.EventInvites)
    End Sub

End Class
