''' <summary>
''' Checks reading of user profiles: the signed-in user, a single profile with every nested part
''' filled, a list of profiles kept separate, UTF-8 names and raw FQL replies. FromUnix is shared
''' with the other test classes; it turns the service's Unix timestamps into the local times the
''' client is expected to return.
''' </summary>
Public Class ProfileTests

    ''' <summary>
    ''' Starting from a UTC epoch and converting only at the end keeps the instant fixed, so the
    ''' expected times agree with the client's in any local zone.
    ''' </summary>
    Friend Shared Function FromUnix(ByVal Seconds As Double) As DateTime
        Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(Seconds).ToLocalTime()
    End Function

    <Fact>
    Public Sub GetsTheLoggedInUser()
        Assert.Equal("100001", SignedInClient().usersGetLoggedInUser())
    End Sub

    <Fact>
    Public Sub FillsEveryPartOfAProfile()
        Dim p As New FacebookRestClient.FacebookProfile
        Assert.True(SignedInClient().usersGetInfo("100001", p))

        Assert.Equal("100001", p.UserID)
        Assert.Equal("Hartley", p.Lastname)
        Assert.Equal("March 3, 1990", p.Birthday)
        Assert.Equal(FacebookRestClient.Gender.Female, p.Gender)
        ' LookingFor and the genders are flag sets: two reply values combine with Or into one
        ' value.
        Assert.Equal(FacebookRestClient.LookingFor.Friendship Or FacebookRestClient.LookingFor.Dating, p.LookingFor)
        Assert.Equal(FacebookRestClient.Gender.Male Or FacebookRestClient.Gender.Female, p.LookingForGenders)
        Assert.Equal(FacebookRestClient.RelationshipStatus.InARelationship, p.RelationshipStatus)
        Assert.Equal("100002", p.SignificantOtherID)
        Assert.True(p.IsApplicationUser)
        Assert.Equal("https://localhost:8443/pic/100001.png?type=normal&v=2", p.PictureURL)
        Assert.Equal(FromUnix(1765400000), p.ProfileUpdateTime)
        Assert.Equal(4, p.NotesCount)
        Assert.Equal(17, p.WallCount)

        Assert.Equal("Portland", p.HometownLocation.City)
        Assert.Equal("Oregon", p.HometownLocation.State)
        Assert.Equal("Seattle", p.CurrentLocation.City)

        ' Affiliations holds AffiliationCount entries in reply order, so index 2 is the third
        ' entry, a geography network.
        Assert.Equal(3, p.AffiliationCount)
        Assert.Equal(FacebookRestClient.AffiliationType.College, p.Affiliations(0).AffiliationType)
        Assert.Equal("Alumnus/Alumna", p.Affiliations(0).Status)
        Assert.Equal(FacebookRestClient.AffiliationType.Geography, p.Affiliations(2).AffiliationType)

        Assert.Equal("is planning the coast ride", p.CurrentStatus.Status)
        Assert.Equal(FromUnix(1765650000), p.CurrentStatus.UpdateTime)

        Assert.Equal("Lincoln High School", p.HighSchool1.Name)
        Assert.Equal("7022", p.HighSchool2.ID)
        Assert.Equal("2008", p.HighSchool2.GraduationYear)

        Assert.Equal(2, p.EducationCount)
        ' Several concentrations are joined into one comma-separated string.
        Assert.Equal("Mathematics, Geography", p.EducationInfo(0).Concentrations)
        Assert.Equal("2014", p.EducationInfo(1).GraduationYear)

        Assert.Equal(1, p.WorkHistoryCount)
        Assert.Equal("Cascade Maps", p.WorkHistory(0).CompanyName)
        Assert.Equal("Seattle", p.WorkHistory(0).Location.City)
    End Sub

    <Fact>
    Public Sub KeepsTheProfilesOfAListApart()
        Dim ids() As String = {"100002", "100003"}, profiles() As FacebookRestClient.FacebookProfile = Nothing
        Assert.Equal(2, SignedInClient().usersGetInfo(ids, profiles))

        Assert.Equal("Marcus", profiles(0).Firstname)
        Assert.Equal(2, profiles(0).WorkHistoryCount)
        ' A missing graduation year stays Nothing rather than becoming an empty string.
        Assert.Null(profiles(0).HighSchool2.GraduationYear)
        Assert.Equal("Priya", profiles(1).Firstname)
        Assert.Equal("Chennai", profiles(1).HometownLocation.City)
        ' Priya's profile has no work history or affiliations. The zero counts show that Marcus's
        ' entries did not spill into hers.
        Assert.Equal(0, profiles(1).WorkHistoryCount)
        Assert.Equal(0, profiles(1).AffiliationCount)
        Assert.Equal("is reading", profiles(1).CurrentStatus.Status)
    End Sub

    <Fact>
    Public Sub ReadsRepliesAsUtf8()
        Dim fb As FacebookRestClient = SignedInClient(), p As New FacebookRestClient.FacebookProfile
        Assert.True(fb.usersGetInfo(fb.CurrentUserID, p))
        ' The ë comes through intact only if the reply bytes are read as UTF-8.
        Assert.Equal("Zoë Hartley", p.Firstname & " " & p.Lastname)
    End Sub

    <Fact>
    Public Sub RunsAnFqlQuery()
        Dim fb As FacebookRestClient = SignedInClient()
        Dim result As String = fb.fqlQuery("SELECT first_name, hometown_location FROM user WHERE uid = 100002")
        Assert.Contains("<first_name>Marcus</first_name>", result)
        Assert.Contains("<city>Lagos</city>", result)
        ' The ampersand inside the query must reach the service intact; otherwise no event would
        ' match the name.
        Assert.Contains("<eid>200003</eid>", fb.fqlQuery("SELECT eid FROM event WHERE name = 'Picnic & Games'"))
    End Sub

End Class
