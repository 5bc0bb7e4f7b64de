''' <summary>
''' Exercises each overload of eventsGet: no filter, a single id, a list of ids, a time window and
''' an RSVP status. It also checks that eventsGetMembers merges the per-reply lists into one ordered
''' array.
''' </summary>
Public Class EventTests

    <Fact>
    Public Sub GetsEventsInEachForm()
        Dim fb As FacebookRestClient = SignedInClient(), events() As FacebookRestClient.FacebookEvent = Nothing

        Assert.Equal(3, fb.eventsGet(events))
        Assert.Equal("200001 200002 200003", Listed(events, Function(e) e.EID))

        Dim one As New FacebookRestClient.FacebookEvent
        Assert.True(fb.eventsGet("200002", one))
        Assert.Equal("Book Club Night", one.Name)
        Assert.Equal("Portland", one.Venue.City)
        ' FromUnix turns the service's Unix seconds into local time, so the compared times match
        ' in whatever zone the tests run.
        Assert.Equal(ProfileTests.FromUnix(1776000000), one.StartTime)

        Dim ids() As String = {"200001", "200003"}
        Assert.Equal(2, fb.eventsGet(ids, events))
        Assert.Equal("200001 200003", Listed(events, Function(e) e.EID))

        ' Only events 200002 and 200003 start inside this window; 200001 falls outside it.
        Assert.Equal(2, fb.eventsGet(ProfileTests.FromUnix(1774000000), ProfileTests.FromUnix(1782000000), events))
        Assert.Equal("200002 200003", Listed(events, Function(e) e.EID))

        Assert.Equal(1, fb.eventsGet(FacebookRestClient.RSVPStatus.Unsure, events))
        Assert.Equal("200002", events(0).EID)
        Assert.Equal(FacebookRestClient.RSVPStatus.Unsure, events(0).RSVP)
    End Sub

    <Fact>
    Public Sub MergesTheReplyListsOfAnEvent()
        Dim members() As FacebookRestClient.EventMembership = Nothing
        Assert.Equal(5, SignedInClient().eventsGetMembers("200001", members))
        ' Members come back grouped by reply: attending first, then unsure, declined and not
        ' replied.
        Assert.Equal("100001:Attending 100002:Attending 100003:Unsure 100004:Declined 100005:NotReplied",
                     Listed(members, Function(m) m.UserID & ":" & m.RSVPStatus.ToString()))
    End Sub

End Class
