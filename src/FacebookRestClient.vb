' Wraps a signed REST API over HTTP POST and turns its XML replies into the public structures
' declared below. The API methods clear the error fields, and the data methods return early until
' a session exists. They put their arguments in a NameValueCollection for callRemoteMethod, which
' adds the shared arguments, signs them with GenerateSignature and posts them. Replies come back
' as raw text and are read by GetXMLData, a plain string search that returns an element's inner
' text. ProcessProfiles, ProcessEvents and ProcessGroups cut repeated elements apart and fill
' arrays from them. A session comes from authCreateToken, a browser visit to UserLogonURL and then
' authGetSession, or it is restored by assigning CurrentSession.
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' One instance holds one key pair, one session and one set of error fields. Every remote call
''' advances the shared request counter and every API method rewrites the error fields, so calls
''' made on the same instance from several threads all touch the same state.
''' </summary>
Public Class FacebookRestClient

#Region "Enums and Structures"

    ''' <summary>
    ''' The values are powers of two, so they can be combined with Or. eventsGet turns a single
    ''' value into the service's filter text, and ProcessEvents copies the value it was given onto
    ''' every event it builds. NotSpecified (0) means no filter was asked for.
    ''' </summary>
    Public Enum RSVPStatus
        NotSpecified = 0
        Attending = 1
        Unsure = 2
        Declined = 4
        NotReplied = 8
    End Enum

    ''' <summary>
    ''' ProcessProfiles sets one of these by matching the reply's English text exactly. Text that
    ''' matches no case leaves the field at 0, which is Unspecified, because each profile starts
    ''' from a new structure.
    ''' </summary>
    Public Enum RelationshipStatus
        Unspecified = 0
        IsSingle = 1
        InARelationship = 2
        InAnOpenRelationship = 4
        Engaged = 8
        Married = 16
        ItsComplicated = 32
    End Enum

    ''' <summary>
    ''' ProcessProfiles combines these with Or, one bit for each seeking entry it recognises. For
    ''' example, a user seeking "Friendship" and "Dating" gets 1 Or 4 = 5.
    ''' </summary>
    Public Enum LookingFor
        Unspecified = 0
        Friendship = 1
        Relationship = 2
        Dating = 4
        RandomPlay = 8
        WhateverICanGet = 16
    End Enum

    ''' <summary>
    ''' Used as a single value for a profile's own Gender and as a set of bits for
    ''' LookingForGenders. A user interested in both gets Male Or Female = 3 there.
    ''' </summary>
    Public Enum Gender
        Unspecified = 0
        Male = 1
        Female = 2
    End Enum

    ''' <summary>
    ''' groupGetMembers tags each uid with the list it was found in. NotReplied is 0, so it is also
    ''' the value a new GroupMembership starts with.
    ''' </summary>
    Public Enum MembershipType
        NotReplied = 0
        Member = 1
        Officer = 2
        Admin = 4
    End Enum

    ''' <summary>
    ''' Numbering starts at 1. An affiliation whose type text matches none of the four strings
    ''' ProcessProfiles knows keeps 0, which has no named member here.
    ''' </summary>
    Public Enum AffiliationType
        College = 1
        HighSchool = 2
        Work = 3
        Geography = 4
    End Enum

    ''' <summary>
    ''' Filled from city, state, country and zip child elements. Street is only read for group
    ''' venues, and ZipCode only for profile and work locations. Every field stays Nothing when the
    ''' parent element is missing from the reply.
    ''' </summary>
    Public Structure LocationInfo
        Public Street As String
        Public City As String
        Public State As String
        Public Country As String
        Public ZipCode As String
    End Structure

    ''' <summary>
    ''' Used for the two hs_info schools (ID, Name, GraduationYear) and for education_history
    ''' entries (Name, GraduationYear, Concentrations). Concentrations holds every concentration
    ''' joined by ", ".
    ''' </summary>
    Public Structure SchoolInfo
        Public ID As String
        Public Name As String
        Public GraduationYear As String
        Public Concentrations As String
    End Structure

    ''' <summary>
    ''' StartDate and EndDate are copied as raw text from the reply and are not decoded as
    ''' timestamps.
    ''' </summary>
    Public Structure WorkInfo
        Public CompanyName As String
        Public Position As String
        Public Description As String
        Public Location As LocationInfo
        Public StartDate As String
        Public EndDate As String
    End Structure

    ''' <summary>
    ''' Read and written through CurrentSession so that a session can be saved and resumed.
    ''' RequestNumber is carried along so that call_id keeps growing after a resume. The user id and
    ''' the signing secret are not part of it: the setter fetches the id again, and the secret stays
    ''' whatever the instance already holds.
    ''' </summary>
    Public Structure SessionInformation
        Public SessionKey As String
        Public AuthToken As String
        Public RequestNumber As Integer
        Public SessionExpires As DateTime
    End Structure

    ''' <summary>
    ''' One pair read from an id_map element by updateDecodeIDs.
    ''' </summary>
    Public Structure UpdateIDMapping
        Public OldID As String
        Public NewID As String
    End Structure

    ''' <summary>
    ''' UpdateTime is decoded from seconds since 1970 into local time by DecodeFacebookTimestamp.
    ''' </summary>
    Public Structure UserStatus
        Public Status As String
        Public UpdateTime As DateTime
    End Structure

    ''' <summary>
    ''' Name, Status, Year and NID are raw element text. AffiliationType comes from matching the
    ''' type text in ProcessProfiles.
    ''' </summary>
    Public Structure AffiliationInfo
        Public AffiliationType As AffiliationType
        Public Name As String
        Public Status As String
        Public Year As String
        Public NID As String
    End Structure

    ''' <summary>
    ''' eventsGetMembers produces one entry for each uid in each RSVP list, and RSVPStatus holds the
    ''' single value of that list.
    ''' </summary>
    Public Structure EventMembership
        Public UserID As String
        Public RSVPStatus As RSVPStatus
    End Structure

    Public Structure GroupMembership
        Public UserID As String
        Public MembershipType As MembershipType
    End Structure

    ''' <summary>
    ''' Start, end and update times are decoded into local time. RSVP echoes the filter that
    ''' eventsGet was called with rather than anything read from the reply. Venue carries only City,
    ''' State and Country.
    ''' </summary>
    Public Structure FacebookEvent
        Public EID As String
        Public Name As String
        Public TagLine As String
        Public NID As String
        Public SmallPicture As String
        Public MediumPicture As String
        Public LargePicture As String
        Public Host As String
        Public Description As String
        Public EventType As String
        Public EventSubtype As String
        Public Creator As String
        Public UpdatedTime As DateTime
        Public Location As String
        Public StartTime As DateTime
        Public EndTime As DateTime
        Public Venue As LocationInfo
        Public RSVP As RSVPStatus
    End Structure

    ''' <summary>
    ''' Built by ProcessGroups. UpdatedTime is local time, and Venue adds Street, City, State and
    ''' Country when the reply has a venue element.
    ''' </summary>
    Public Structure FacebookGroup
        Public GID As String
        Public Name As String
        Public NID As String
        Public Description As String
        Public GroupType As String
        Public GroupSubType As String
        Public RecentNews As String
        Public SmallPicture As String
        Public MediumPicture As String
        Public LargePicture As String
        Public Creator As String
        Public UpdatedTime As DateTime
        Public Office As String
        Public Website As String
        Public Venue As LocationInfo
    End Structure

    ''' <summary>
    ''' Filled by notificationsGet. A count or time whose parent element is missing keeps its
    ''' default (0, or DateTime.MinValue rather than the epoch). After a successful call each array
    ''' holds at least one slot, and a single Nothing entry means nothing was listed.
    ''' </summary>
    Public Structure Statistics
        Public UnreadMessages As Integer
        Public LastMessageTime As DateTime
        Public UnreadPokes As Integer
        Public LastPokeTime As DateTime
        Public UnreadShares As Integer
        Public LastShareTime As DateTime
        Public FriendRequests() As String
        Public GroupInvites() As String
        Public EventInvites() As String
    End Structure

    ''' <summary>
    ''' AreFriends is True only when the reply's are_friends text is exactly "1", and it stays False
    ''' for any other text.
    ''' </summary>
    Public Structure FriendRelation
        Public UserID1 As String
        Public UserID2 As String
        Public AreFriends As Boolean
    End Structure

    ''' <summary>
    ''' The URL fields have "&amp;amp;" turned back into "&amp;", and Created is in local time.
    ''' </summary>
    Public Structure Photo
        Public PID As String
        Public AID As String
        Public Link As String
        Public SmallSource As String
        Public MediumSource As String
        Public LargeSource As String
        Public Caption As String
        Public Created As DateTime
        Public Owner As String
    End Structure

    ''' <summary>
    ''' Size comes from CInt of the size text, so the album reply must carry a number there.
    ''' </summary>
    Public Structure PhotoAlbum
        Public Name As String
        Public AID As String
        Public Created As DateTime
        Public Modified As DateTime
        Public Description As String
        Public Location As String
        Public Size As Integer
    End Structure

    ''' <summary>
    ''' Each count is paired with its array (AffiliationCount, EducationCount, WorkHistoryCount).
    ''' The arrays grow only when an item is found, so an array stays Nothing while its count is 0.
    ''' The Web...Link fields are built locally from the uid, not read from the reply.
    ''' </summary>
    Public Structure FacebookProfile
        Public UserID As String
        Public Firstname As String
        Public Lastname As String
        Public Gender As Gender
        Public LookingFor As LookingFor
        Public LookingForGenders As Gender
        Public AffiliationCount As Integer
        Public Affiliations() As AffiliationInfo
        Public SignificantOtherID As String
        Public Birthday As String
        Public PictureSmallURL As String
        Public PictureURL As String
        Public PictureBigURL As String
        Public RelationshipStatus As RelationshipStatus
        Public ProfileUpdateTime As DateTime
        Public CurrentStatus As UserStatus
        Public IsApplicationUser As Boolean
        Public WebProfileLink As String
        Public WebPokeLink As String
        Public WebAddFriendLink As String
        Public WebSendMessageLink As String
        Public WebPicturesOfUserLink As String
        Public WebPicturesByUserLink As String
        Public WebPostOnUserWallLink As String
        Public WebNotesByUserLink As String
        Public CurrentLocation As LocationInfo
        Public HometownLocation As LocationInfo
        Public HighSchool1 As SchoolInfo
        Public HighSchool2 As SchoolInfo
        Public EducationCount As Integer
        Public EducationInfo() As SchoolInfo
        Public WorkHistoryCount As Integer
        Public WorkHistory() As WorkInfo
        Public Religion As String
        Public PoliticalViews As String
        Public Interests As String
        Public Activities As String
        Public FavoriteBooks As String
        Public FavoriteMovies As String
        Public FavoriteMusic As String
        Public FavoriteTVShows As String
        Public FavoriteQuotes As String
        Public AboutMe As String
        Public NotesCount As Integer
        Public WallCount As Integer
    End Structure

#End Region

#Region " Constants and Class Declarations"
    ''' <summary>
    ''' Sent as api_key with every remote call and used in the login URLs.
    ''' </summary>
    Private m_APIKey As String
    ''' <summary>
    ''' Appended to the signing string. authGetSession replaces it when its reply carries a
    ''' non-empty secret, and every later signature then uses the new value.
    ''' </summary>
    Private m_Secret As String
    ''' <summary>
    ''' The data methods test this first and return their empty result while it is False.
    ''' authGetSession and the CurrentSession setter set it to True, and nothing in this class sets
    ''' it back to False.
    ''' </summary>
    Private m_LoggedIn As Boolean
    ''' <summary>
    ''' Sent as session_key with every call, including calls made before a session exists.
    ''' </summary>
    Private m_SessionKey As String
    ''' <summary>
    ''' Set by authCreateToken or by a non-empty argument to authGetSession, and placed in the
    ''' normal logon URL.
    ''' </summary>
    Private m_AuthToken As String
    ''' <summary>
    ''' Taken from authGetSession's reply or fetched by the CurrentSession setter. eventsGet and
    ''' groupsGet use it when no user is given.
    ''' </summary>
    Private m_UID As String

    ''' <summary>
    ''' Local time from DecodeFacebookTimestamp. InfiniteSession compares it with the epoch.
    ''' </summary>
    Private m_SessionExpires As DateTime
    ''' <summary>
    ''' Raised by 1 to 11 before each remote call and sent as call_id, so successive calls carry
    ''' increasing ids.
    ''' </summary>
    Private m_RequestNumber As Integer

    ''' <summary>
    ''' The fields from here to m_FunctionLastError are reset by ClearLastError when an API method
    ''' starts and filled by ParseFacebookError, so they describe only the latest call.
    ''' </summary>
    Private m_LastErrorNumber As Integer
    Private m_LastErrorFunction As String
    Private m_LastErrorMessage As String
    Private m_FunctionLastError As Boolean
    ''' <summary>
    ''' True from both constructors. While True, a service error throws; while False, the method
    ''' returns 0, False or "" and the caller must check ErrorReturned.
    ''' </summary>
    Private m_UseExceptionBasedErrors As Boolean
#End Region

#Region "Constructors and Destructors"

    ''' <summary>
    ''' Randomize seeds Rnd, which callRemoteMethod uses to size each step of the request counter.
    ''' No network call happens here.
    ''' </summary>
    Public Sub New(ByVal APIKey As String, ByVal Secret As String)
        MyBase.New()
        Randomize()
        m_Secret = Secret
        m_APIKey = APIKey
        m_UseExceptionBasedErrors = True
    End Sub

    ''' <summary>
    ''' The order of these steps matters. Exceptions are switched on before CurrentSession is
    ''' assigned, and that setter makes a remote call to fetch the user id. A service error in that
    ''' call therefore throws out of the constructor. Session is only read.
    ''' </summary>
    Public Sub New(ByVal APIKey As String, ByVal Secret As String, ByRef Session As SessionInformation)
        MyBase.New()
        Randomize()
        m_Secret = Secret
        m_APIKey = APIKey
        m_UseExceptionBasedErrors = True
        Me.CurrentSession = Session
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' authCreateToken must run first so that m_AuthToken is in the URL; before that the auth_token
    ''' value is empty. InfiniteSession swaps in a different base URL with no auth_token at all. The
    ''' popup and skipcookie switches are appended after either base, for example
    ''' "...&amp;v=1.0&amp;popup&amp;skipcookie".
    ''' </summary>
    Public ReadOnly Property UserLogonURL(Optional ByVal PopupWindow As Boolean = False, Optional ByVal SkipCookie As Boolean = False, Optional ByVal InfiniteSession As Boolean = False) As String
        Get
            Dim CallURL As String = "https://api.facebook.com/login.php?api_key=" & m_APIKey & "&auth_token=" & m_AuthToken & "&v=1.0"
            If InfiniteSession Then CallURL = "https://www.facebook.com/code_gen.php?api_key=" & m_APIKey & "&v=1.0"
            If PopupWindow Then CallURL &= "&popup"
            If SkipCookie Then CallURL &= "&skipcookie"
            Return CallURL
        End Get
    End Property

    ''' <summary>
    ''' Returns "" until a session exists, so callers can't read a stale id before login.
    ''' </summary>
    Public ReadOnly Property CurrentUserID() As String
        Get
            If LoggedIn Then Return m_UID Else Return ""
        End Get
    End Property

    Public ReadOnly Property SessionKey() As String
        Get
            Return m_SessionKey
        End Get
    End Property

    ''' <summary>
    ''' True when the stored expiry is the epoch: bare, as the decoder returns for a missing,
    ''' empty or unparseable "expires", or in local time, as it returns for "0".
    ''' </summary>
    Public ReadOnly Property InfiniteSession() As Boolean
        Get
            Return m_SessionExpires = New DateTime(1970, 1, 1) Or m_SessionExpires = New DateTime(1970, 1, 1).ToLocalTime
        End Get
    End Property

    Public ReadOnly Property LoggedIn() As Boolean
        Get
            Return m_LoggedIn
        End Get
    End Property

    ''' <summary>
    ''' The error code that the latest call recorded, or 0 when it recorded none.
    ''' </summary>
    Public ReadOnly Property LastErrorNumber() As Integer
        Get
            Return m_LastErrorNumber
        End Get
    End Property

    ''' <summary>
    ''' Holds the method name found among the error reply's arg entries (the one whose key is
    ''' "method"). It is "" when no such entry exists.
    ''' </summary>
    Public ReadOnly Property LastErrorFunction() As String
        Get
            Return m_LastErrorFunction
        End Get
    End Property

    ''' <summary>
    ''' True only when the latest call parsed an error reply. An empty reply from a failed send or
    ''' signing leaves it False, even though the call returned nothing.
    ''' </summary>
    Public ReadOnly Property ErrorReturned() As Boolean
        Get
            Return m_FunctionLastError
        End Get
    End Property

    ''' <summary>
    ''' Applies to every later call on this instance. It can be switched at any time.
    ''' </summary>
    Public Property UseStructuredExceptions() As Boolean
        Get
            Return m_UseExceptionBasedErrors
        End Get
        Set(ByVal value As Boolean)
            m_UseExceptionBasedErrors = value
        End Set
    End Property

    ''' <summary>
    ''' The getter builds a new snapshot each time, so changing the returned structure does not
    ''' touch the instance.
    ''' </summary>
    Public Property CurrentSession() As SessionInformation
        Get
            Return New SessionInformation With {.AuthToken = m_AuthToken, .RequestNumber = m_RequestNumber, .SessionKey = m_SessionKey, .SessionExpires = m_SessionExpires}
        End Get
        Set(ByVal value As SessionInformation)
            m_AuthToken = value.AuthToken
            m_RequestNumber = value.RequestNumber
            m_SessionKey = value.SessionKey
            m_SessionExpires = value.SessionExpires
            ' Must come before the next line: usersGetLoggedInUser returns early while m_LoggedIn
            ' is False.
            m_LoggedIn = True
            ' Makes a remote call, because SessionInformation carries no user id. A service error
            ' here throws when structured exceptions are on.
            m_UID = Me.usersGetLoggedInUser
        End Set
    End Property

#End Region

#Region " Facebook Authorization API Calls "

    ''' <summary>
    ''' First step of the login sequence. It needs no session and stores the new token for
    ''' UserLogonURL and authGetSession. It returns "" after a service error when exceptions are
    ''' off.
    ''' </summary>
    Public Function authCreateToken() As String

        Dim TempResult As String

        Me.ClearLastError()

        TempResult = callRemoteMethod("facebook.auth.createToken", Nothing)
        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return ""
        End If

        ' The token is the whole inner text of the response element, and it is kept on the
        ' instance as well as returned.
        m_AuthToken = GetXMLData(TempResult, "auth_createToken_response")
        Return m_AuthToken

    End Function

    ''' <summary>
    ''' Trades an auth token for a session. An empty argument reuses the token stored by
    ''' authCreateToken, while a non-empty one is stored for later use. On success it fills the
    ''' session key, uid and expiry, may replace the signing secret, and marks the instance as
    ''' logged in.
    ''' </summary>
    Public Function authGetSession(Optional ByVal AuthToken As String = "") As Boolean

        Dim TempResult As String, FuncParams As System.Collections.Specialized.NameValueCollection, TempStr As String

        Me.ClearLastError()

        If AuthToken = "" Then AuthToken = m_AuthToken Else m_AuthToken = AuthToken

        FuncParams = New System.Collections.Specialized.NameValueCollection

        FuncParams.Add("auth_token", AuthToken)

        TempResult = callRemoteMethod("facebook.auth.getSession", FuncParams)

        ' An empty reply means that no answer came, so nothing is stored.
        If TempResult = "" Then Return False

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return False
        End If

        m_SessionKey = Me.GetXMLData(TempResult, "session_key")
        m_UID = Me.GetXMLData(TempResult, "uid")
        ' An "expires" of "0" decodes to the epoch in local time, which InfiniteSession treats as
        ' a session that does not expire.
        m_SessionExpires = DecodeFacebookTimestamp(Me.GetXMLData(TempResult, "expires"))

        TempStr = Me.GetXMLData(TempResult, "secret")
        ' Replaced only when the reply carries a non-empty secret. From here on every signature
        ' uses it, and the value passed to the constructor is gone from the instance.
        If Not TempStr = "" Then m_Secret = TempStr

        m_LoggedIn = True
        Return True

    End Function

#End Region

#Region "Facebook Query Language API Calls"

    ''' <summary>
    ''' Returns the raw reply text for the caller to parse. With exceptions off, an error reply is
    ''' returned unchanged after the error fields are set, so callers must check ErrorReturned
    ''' rather than test for "". It returns "" when there is no session.
    ''' </summary>
    Public Function fqlQuery(ByVal QueryString As String) As String

        Me.ClearLastError()

        If Not m_LoggedIn Then Return ""

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection

        FuncParams.Add("query", QueryString)

        TempResult = callRemoteMethod("facebook.fql.query", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
        End If

        Return TempResult

    End Function

#End Region

#Region " Events API Calls "

    ''' <summary>
    ''' Events for the logged-in user (m_UID). Any exception while parsing the reply is swallowed
    ''' and gives 0, which leaves Events in whatever state ProcessEvents reached.
    ''' </summary>
    Public Function eventsGet(ByRef Events() As FacebookEvent) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection

        FuncParams.Add("uid", m_UID)

        TempResult = callRemoteMethod("facebook.events.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            ' Assigning to the function name sets the return value, so the count from
            ' ProcessEvents is returned.
            eventsGet = ProcessEvents(TempResult, Events)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Fetches a single event by id. It returns True only when exactly one event was parsed.
    ''' FBEvent is left untouched on every False path.
    ''' </summary>
    Public Function eventsGet(ByVal EID As String, ByRef FBEvent As FacebookEvent) As Boolean

        Me.ClearLastError()

        If Not m_LoggedIn Then Return False

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, numReturned As Integer, theevents(0) As FacebookEvent

        FuncParams.Add("eids", EID)

        TempResult = callRemoteMethod("facebook.events.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return False
        End If

        Try
            numReturned = ProcessEvents(TempResult, theevents)
        Catch ex As Exception
            Return False
        End Try
        ' If the reply held zero events or more than one, the call reports failure instead of
        ' picking one.
        If numReturned = 1 Then FBEvent = theevents(0) Else Return False

        Return True

    End Function

    ''' <summary>
    ''' Ids are joined with commas, so {"1","2","3"} is sent as "1,2,3".
    ''' </summary>
    Public Function eventsGet(ByRef EventIDs() As String, ByRef Events() As FacebookEvent) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, eidstr As String = "", i As Integer

        ' An empty id list returns 0 without a remote call, and Events is left as it was.
        If EventIDs.Length = 0 Then Return 0
        For i = 0 To EventIDs.Length - 1
            If i > 0 Then eidstr &= ","
            eidstr &= EventIDs(i)
        Next

        FuncParams.Add("eids", eidstr)

        TempResult = callRemoteMethod("facebook.events.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            eventsGet = ProcessEvents(TempResult, Events)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Events within a time range. Both bounds are sent as seconds since 1970 in UTC.
    ''' </summary>
    Public Function eventsGet(ByVal StartBound As DateTime, ByVal EndBound As DateTime, ByRef Events() As FacebookEvent) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection

        ' EncodeFacebookTimestamp treats an unspecified DateTime as local time before converting
        ' it to UTC.
        FuncParams.Add("start_date", EncodeFacebookTimestamp(StartBound))
        FuncParams.Add("end_date", EncodeFacebookTimestamp(EndBound))

        TempResult = callRemoteMethod("facebook.events.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            eventsGet = ProcessEvents(TempResult, Events)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Each single RSVPStatus value maps to the service's filter word. NotSpecified, or a
    ''' combination such as Attending Or Unsure = 3, matches no case and sends an empty rsvp_status.
    ''' </summary>
    Public Function eventsGet(ByVal RSVPStatus As RSVPStatus, ByRef Events() As FacebookEvent) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, strRSVP As String
        strRSVP = ""
        Select Case RSVPStatus
            Case RSVPStatus.Attending
                strRSVP = "attending"
            Case RSVPStatus.Declined
                strRSVP = "declined"
            Case RSVPStatus.NotReplied
                strRSVP = "not_replied"
            Case RSVPStatus.Unsure
                strRSVP = "unsure"
        End Select

        FuncParams.Add("rsvp_status", strRSVP)

        TempResult = callRemoteMethod("facebook.events.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            ' The filter is passed on so that each returned event records which status it was
            ' fetched under.
            eventsGet = ProcessEvents(TempResult, Events, RSVPStatus)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Lists the members of an event, grouped by reply. The attending, unsure, declined and
    ''' not_replied sections are read in turn, and their uids are appended in that order, each
    ''' tagged with its section's status. It returns the total entry count.
    ''' </summary>
    Public Function eventsGetMembers(ByVal EventID As String, ByRef EventMembers() As EventMembership) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, _
            FuncParams As New System.Collections.Specialized.NameValueCollection, _
            Attending As String, Declined As String, Unsure As String, NotReplied As String, _
            TempCount As Integer, TempUID As String, TempEvent As EventMembership

        FuncParams.Add("eid", EventID)
        TempResult = callRemoteMethod("facebook.events.getMembers", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Attending = GetXMLData(TempResult, "attending")
        Unsure = GetXMLData(TempResult, "unsure")
        Declined = GetXMLData(TempResult, "declined")
        NotReplied = GetXMLData(TempResult, "not_replied")

        ' Starts from an empty array (upper bound -1), so the first append grows it to length 1.
        ReDim EventMembers(-1)

        TempCount = 0

        ' Each loop reads the next uid before appending the current one, and each append grows the
        ' array by one. With two attending uids and one unsure uid, the result is [attending,
        ' attending, unsure].
        TempUID = GetXMLData(Attending, "uid")
        While Not TempUID = ""
            TempEvent = New EventMembership
            TempEvent.UserID = TempUID
            TempEvent.RSVPStatus = RSVPStatus.Attending
            TempCount += 1
            TempUID = GetXMLData(Attending, "uid", TempCount)
            ReDim Preserve EventMembers(EventMembers.Length)
            EventMembers(EventMembers.Length - 1) = TempEvent
        End While

        TempCount = 0

        TempUID = GetXMLData(Unsure, "uid")
        While Not TempUID = ""
            TempEvent = New EventMembership
            TempEvent.UserID = TempUID
            TempEvent.RSVPStatus = RSVPStatus.Unsure
            TempCount += 1
            TempUID = GetXMLData(Unsure, "uid", TempCount)
            ReDim Preserve EventMembers(EventMembers.Length)
            EventMembers(EventMembers.Length - 1) = TempEvent
        End While

        TempCount = 0

        TempUID = GetXMLData(Declined, "uid")
        While Not TempUID = ""
            TempEvent = New EventMembership
            TempEvent.UserID = TempUID
            TempEvent.RSVPStatus = RSVPStatus.Declined
            TempCount += 1
            TempUID = GetXMLData(Declined, "uid", TempCount)
            ReDim Preserve EventMembers(EventMembers.Length)
            EventMembers(EventMembers.Length - 1) = TempEvent
        End While

        TempCount = 0

        TempUID = GetXMLData(NotReplied, "uid")
        While Not TempUID = ""
            TempEvent = New EventMembership
            TempEvent.UserID = TempUID
            TempEvent.RSVPStatus = RSVPStatus.NotReplied
            TempCount += 1
            TempUID = GetXMLData(NotReplied, "uid", TempCount)
            ReDim Preserve EventMembers(EventMembers.Length)
            EventMembers(EventMembers.Length - 1) = TempEvent
        End While

        ' The array length equals the number of appended entries, so it is used as the result.
        Return EventMembers.Length

    End Function

#End Region

#Region "Friends API Calls"

    ''' <summary>
    ''' Copies every uid in the reply into FriendsList, in reply order, and returns how many were
    ''' found.
    ''' </summary>
    Public Function friendsGet(ByRef FriendsList() As String) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, TempID As String, TempCount As Integer

        TempResult = callRemoteMethod("facebook.friends.get")

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ' The list starts with one slot, so a reply with no uids leaves a one-element array
        ' holding Nothing. The returned count, not the array length, tells how many ids are real.
        ReDim FriendsList(0)

        TempID = Me.GetXMLData(TempResult, "uid")
        While Not TempID = ""
            ' Grows the array to exactly TempCount + 1 before writing, so after n ids it has
            ' length n.
            ReDim Preserve FriendsList(TempCount)
            FriendsList(TempCount) = TempID
            TempCount += 1
            TempID = Me.GetXMLData(TempResult, "uid", TempCount)
        End While

        Return TempCount

    End Function

    ''' <summary>
    ''' Same reading as friendsGet, but for the method that lists friends who use the application.
    ''' </summary>
    Public Function friendsGetAppUsers(ByRef FriendsList() As String) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, TempID As String, TempCount As Integer

        TempResult = callRemoteMethod("facebook.friends.getAppUsers")

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ReDim FriendsList(0)

        TempID = Me.GetXMLData(TempResult, "uid")
        While Not TempID = ""
            ReDim Preserve FriendsList(TempCount)
            FriendsList(TempCount) = TempID
            TempCount += 1
            TempID = Me.GetXMLData(TempResult, "uid", TempCount)
        End While

        Return TempCount

    End Function

    ''' <summary>
    ''' Checks one pair by wrapping the list form. It returns False on any failure, since the list
    ''' form then returns 0.
    ''' </summary>
    Public Function friendsAreFriends(ByVal UserID1 As String, ByVal UserID2 As String) As Boolean

        Me.ClearLastError()

        If Not m_LoggedIn Then Return False

        Dim IDs1(0) As String, IDs2(0) As String, rel(0) As FriendRelation

        IDs1(0) = UserID1
        IDs2(0) = UserID2

        If friendsAreFriends(IDs1, IDs2, rel) > 0 Then Return rel(0).AreFriends Else Return False

    End Function

    ''' <summary>
    ''' Position i of UserList1 is paired with position i of UserList2, and both lists are sent as
    ''' comma-joined strings. Lists of different lengths return 0 without a remote call, and
    ''' UserRelations is left untouched in that case.
    ''' </summary>
    Public Function friendsAreFriends(ByRef UserList1() As String, ByRef UserList2() As String, ByRef UserRelations() As FriendRelation) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, _
            TempRel As String, UIDsList1 As String = "", UIDsList2 As String = "", i As Integer

        If Not UserList1.Length = UserList2.Length Then Return 0

        For i = 0 To UserList1.Length - 1
            If i > 0 Then UIDsList1 &= ","
            UIDsList1 &= UserList1(i)
        Next

        For i = 0 To UserList2.Length - 1
            If i > 0 Then UIDsList2 &= ","
            UIDsList2 &= UserList2(i)
        Next

        FuncParams.Add("uids1", UIDsList1)
        FuncParams.Add("uids2", UIDsList2)

        TempResult = callRemoteMethod("facebook.friends.areFriends", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ' One slot is kept even when the reply lists no friend_info, as in friendsGet, so the
        ' returned count is what callers must use.
        ReDim UserRelations(0)

        i = 0

        TempRel = Me.GetXMLData(TempResult, "friend_info")
        While Not TempRel = ""

            ReDim Preserve UserRelations(i)
            UserRelations(i).UserID1 = Me.GetXMLData(TempRel, "uid1")
            UserRelations(i).UserID2 = Me.GetXMLData(TempRel, "uid2")
            ' Only the exact text "1" sets True. Anything else keeps the default False of the
            ' newly grown slot.
            If Me.GetXMLData(TempRel, "are_friends") = "1" Then UserRelations(i).AreFriends = True

            i += 1
            TempRel = Me.GetXMLData(TempResult, "friend_info", i)
        End While

        Return i

    End Function

#End Region

#Region " Groups API Calls "

    ''' <summary>
    ''' Groups of the logged-in user. A parse exception gives 0.
    ''' </summary>
    Public Function groupsGet(ByRef Groups() As FacebookGroup) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection

        FuncParams.Add("uid", m_UID)

        TempResult = callRemoteMethod("facebook.groups.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            groupsGet = ProcessGroups(TempResult, Groups)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Groups of the given user. It is the same as the overload above apart from the uid sent.
    ''' </summary>
    Public Function groupsGet(ByVal UserID As String, ByRef Groups() As FacebookGroup) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection

        FuncParams.Add("uid", UserID)

        TempResult = callRemoteMethod("facebook.groups.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            groupsGet = ProcessGroups(TempResult, Groups)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Fetches one group by id. It returns True only when exactly one group was parsed, and Group
    ''' is untouched otherwise.
    ''' </summary>
    Public Function groupsGet(ByVal GroupID As String, ByRef Group As FacebookGroup) As Boolean

        Me.ClearLastError()

        If Not m_LoggedIn Then Return False

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, numreturned As Integer, grps(0) As FacebookGroup

        FuncParams.Add("gids", GroupID)

        TempResult = callRemoteMethod("facebook.groups.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return False
        End If

        Try
            numreturned = ProcessGroups(TempResult, grps)
        Catch ex As Exception
            Return False
        End Try
        If numreturned = 1 Then Group = grps(0) Else Return False

        Return True

    End Function

    ''' <summary>
    ''' Unlike the event-list overload, an empty GroupIDs array is still sent, as an empty gids
    ''' value.
    ''' </summary>
    Public Function groupsGet(ByVal GroupIDs() As String, ByRef Groups() As FacebookGroup) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, grpstr As String = "", i As Integer

        For i = 0 To GroupIDs.Length - 1
            If i > 0 Then grpstr &= ","
            grpstr &= GroupIDs(i)
        Next

        FuncParams.Add("gids", grpstr)

        TempResult = callRemoteMethod("facebook.groups.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            groupsGet = ProcessGroups(TempResult, Groups)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Lists a group's members. The members, officers, admins and not_replied sections are read in
    ''' that order, and each uid is appended with the type of its section. A uid that the reply
    ''' places in several sections appears once for each of them.
    ''' </summary>
    Public Function groupGetMembers(ByVal GroupID As String, ByRef GroupMembers() As GroupMembership) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, _
        FuncParams As New System.Collections.Specialized.NameValueCollection, _
        Members As String, Admins As String, Officers As String, NotReplies As String, _
        TempUID As String, _
        TempMember As GroupMembership, TempCount As Integer

        FuncParams.Add("gid", GroupID)

        TempResult = callRemoteMethod("facebook.group.getMembers", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Members = GetXMLData(TempResult, "members")
        Admins = GetXMLData(TempResult, "admins")
        Officers = GetXMLData(TempResult, "officers")
        NotReplies = GetXMLData(TempResult, "not_replied")

        ' Starts empty, so the count returned below is exactly the number of appended entries.
        ReDim GroupMembers(-1)

        TempCount = 0

        TempUID = GetXMLData(Members, "uid")
        While Not TempUID = ""
            TempMember = New GroupMembership
            TempMember.UserID = TempUID
            TempMember.MembershipType = MembershipType.Member
            TempCount += 1
            TempUID = GetXMLData(Members, "uid", TempCount)
            ReDim Preserve GroupMembers(GroupMembers.Length)
            GroupMembers(GroupMembers.Length - 1) = TempMember
        End While

        TempCount = 0

        TempUID = GetXMLData(Officers, "uid")
        While Not TempUID = ""
            TempMember = New GroupMembership
            TempMember.UserID = TempUID
            TempMember.MembershipType = MembershipType.Officer
            TempCount += 1
            TempUID = GetXMLData(Officers, "uid", TempCount)
            ReDim Preserve GroupMembers(GroupMembers.Length)
            GroupMembers(GroupMembers.Length - 1) = TempMember
        End While

        TempCount = 0

        TempUID = GetXMLData(Admins, "uid")
        While Not TempUID = ""
            TempMember = New GroupMembership
            TempMember.UserID = TempUID
            TempMember.MembershipType = MembershipType.Admin
            TempCount += 1
            TempUID = GetXMLData(Admins, "uid", TempCount)
            ReDim Preserve GroupMembers(GroupMembers.Length)
            GroupMembers(GroupMembers.Length - 1) = TempMember
        End While

        TempCount = 0

        TempUID = GetXMLData(NotReplies, "uid")
        While Not TempUID = ""
            TempMember = New GroupMembership
            TempMember.UserID = TempUID
            TempMember.MembershipType = MembershipType.NotReplied
            TempCount += 1
            TempUID = GetXMLData(NotReplies, "uid", TempCount)
            ReDim Preserve GroupMembers(GroupMembers.Length)
            GroupMembers(GroupMembers.Length - 1) = TempMember
        End While

        Return GroupMembers.Length

    End Function

#End Region

#Region "Notification API Calls"

    ''' <summary>
    ''' Fills Statistics with unread counts, latest times and pending request ids. It returns False
    ''' when nothing came back or on a service error with exceptions off.
    ''' </summary>
    Public Function notificationsGet(ByRef Statistics As Statistics) As Boolean

        Me.ClearLastError()

        If Not m_LoggedIn Then Return False

        Dim TempResult As String, Messages As String, Pokes As String, _
        Groups As String, Events As String, Requests As String, Shares As String, _
        FriendRequestCount As Integer, _
        EventInviteCount As Integer, _
        GroupInviteCount As Integer, _
        TempID As String

        ' Resets the output first, so nothing from an earlier call survives in fields that this
        ' reply lacks.
        Statistics = New Statistics

        TempResult = callRemoteMethod("facebook.notifications.get")

        ' An empty reply means signing or sending failed. The call returns False with no error
        ' recorded.
        If TempResult = "" Then Return False

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return False
        End If

        Messages = Me.GetXMLData(TempResult, "messages")
        If Not Messages = "" Then
            ' CInt throws when the unread text is not numeric, and that exception is not caught in
            ' this method.
            Statistics.UnreadMessages = CInt(Me.GetXMLData(Messages, "unread"))
            Statistics.LastMessageTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(Messages, "most_recent"))
        End If

        Pokes = Me.GetXMLData(TempResult, "pokes")
        If Not Pokes = "" Then
            Statistics.UnreadPokes = CInt(Me.GetXMLData(Pokes, "unread"))
            Statistics.LastPokeTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(Pokes, "most_recent"))
        End If

        Shares = Me.GetXMLData(TempResult, "shares")
        If Not Shares = "" Then
            Statistics.UnreadShares = CInt(Me.GetXMLData(Shares, "unread"))
            Statistics.LastShareTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(Shares, "most_recent"))
        End If

        Requests = Me.GetXMLData(TempResult, "friend_requests")
        ' Each id array starts with one slot, so a reply with none leaves a single Nothing entry.
        ' The arrays grow to n entries for n ids.
        ReDim Statistics.FriendRequests(0)
        TempID = Me.GetXMLData(TempResult, "uid")
        While Not TempID = ""
            ReDim Preserve Statistics.FriendRequests(FriendRequestCount)
            Statistics.FriendRequests(FriendRequestCount) = TempID
            FriendRequestCount += 1
            TempID = Me.GetXMLData(TempResult, "uid", FriendRequestCount)
        End While

        Groups = Me.GetXMLData(TempResult, "group_invites")
        ReDim Statistics.GroupInvites(0)
        TempID = Me.GetXMLData(TempResult, "gid")
        While Not TempID = ""
            ReDim Preserve Statistics.GroupInvites(GroupInviteCount)
            Statistics.GroupInvites(GroupInviteCount) = TempID
            GroupInviteCount += 1
            TempID = Me.GetXMLData(TempResult, "gid", GroupInviteCount)
        End While

        Events = Me.GetXMLData(TempResult, "event_invites")
        ReDim Statistics.EventInvites(0)
        TempID = Me.GetXMLData(TempResult, "eid")
        While Not TempID = ""
            ReDim Preserve Statistics.EventInvites(EventInviteCount)
            Statistics.EventInvites(EventInviteCount) = TempID
            EventInviteCount += 1
            TempID = Me.GetXMLData(TempResult, "eid", EventInviteCount)
        End While

        Return True

    End Function

#End Region

#Region "Photos API Calls"

    ''' <summary>
    ''' Lists a user's albums. The function name serves as both loop counter and return value.
    ''' Albums keeps one empty slot when the reply holds no album.
    ''' </summary>
    Public Function photosGetAlbums(ByVal UserID As String, ByRef Albums() As PhotoAlbum) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, alb As String

        FuncParams.Add("uid", UserID)

        TempResult = callRemoteMethod("facebook.photos.getAlbums", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ReDim Albums(0)
        photosGetAlbums = 0

        alb = GetXMLData(TempResult, "album")
        While Not alb = ""
            ReDim Preserve Albums(photosGetAlbums)
            Albums(photosGetAlbums) = New PhotoAlbum
            Albums(photosGetAlbums).AID = GetXMLData(alb, "aid")
            Albums(photosGetAlbums).Name = GetXMLData(alb, "name")
            Albums(photosGetAlbums).Modified = DecodeFacebookTimestamp(GetXMLData(alb, "modified"))
            Albums(photosGetAlbums).Location = GetXMLData(alb, "location")
            Albums(photosGetAlbums).Description = GetXMLData(alb, "description")
            Albums(photosGetAlbums).Created = DecodeFacebookTimestamp(GetXMLData(alb, "created"))
            ' An album without a numeric size makes CInt throw, and nothing here catches it.
            Albums(photosGetAlbums).Size = CInt(GetXMLData(alb, "size"))
            photosGetAlbums += 1
            alb = GetXMLData(TempResult, "album", photosGetAlbums)
        End While

    End Function

    ''' <summary>
    ''' Photos of a subject (subj_id). URL fields are unescaped the same way as Link.
    ''' </summary>
    Public Function photosGet(ByVal UserID As String, ByRef Photos() As Photo) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, phot As String

        FuncParams.Add("subj_id", UserID)

        TempResult = callRemoteMethod("facebook.photos.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ReDim Photos(0)
        photosGet = 0

        phot = GetXMLData(TempResult, "photo")
        While Not phot = ""
            ReDim Preserve Photos(photosGet)
            Photos(photosGet) = New Photo
            Photos(photosGet).PID = GetXMLData(phot, "pid")
            Photos(photosGet).AID = GetXMLData(phot, "aid")
            Photos(photosGet).Owner = GetXMLData(phot, "owner")
            ' The reply text keeps XML escapes. URLs need them undone, so "x=1&amp;y=2"
            ' becomes "x=1&y=2".
            Photos(photosGet).Link = Replace(GetXMLData(phot, "link"), "&amp;", "&")
            Photos(photosGet).Created = DecodeFacebookTimestamp(GetXMLData(phot, "created"))
            Photos(photosGet).Caption = GetXMLData(phot, "caption")
            Photos(photosGet).SmallSource = Replace(GetXMLData(phot, "src_small"), "&amp;", "&")
            Photos(photosGet).MediumSource = Replace(GetXMLData(phot, "src"), "&amp;", "&")
            Photos(photosGet).LargeSource = Replace(GetXMLData(phot, "src_big"), "&amp;", "&")
            photosGet += 1
            phot = GetXMLData(TempResult, "photo", photosGet)
        End While

    End Function

    ''' <summary>
    ''' Photos from an album. PhotoIDs = Nothing leaves pids out of the request, while an empty
    ''' array sends pids as "". Parsing is the same as in the overload above.
    ''' </summary>
    Public Function photosGet(ByVal AlbumID As String, ByVal PhotoIDs() As String, ByRef Photos() As Photo) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, phot As String

        FuncParams.Add("aid", AlbumID)
        Dim idstr As String = ""
        If Not PhotoIDs Is Nothing Then
            Dim i As Integer
            For i = 0 To PhotoIDs.Length - 1
                If i > 0 Then idstr &= ","
                idstr &= PhotoIDs(i)
            Next
            FuncParams.Add("pids", idstr)
        End If

        TempResult = callRemoteMethod("facebook.photos.get", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ReDim Photos(0)
        photosGet = 0

        phot = GetXMLData(TempResult, "photo")
        While Not phot = ""
            ReDim Preserve Photos(photosGet)
            Photos(photosGet) = New Photo
            Photos(photosGet).PID = GetXMLData(phot, "pid")
            Photos(photosGet).AID = GetXMLData(phot, "aid")
            Photos(photosGet).Owner = GetXMLData(phot, "owner")
            Photos(photosGet).Link = Replace(GetXMLData(phot, "link"), "&amp;", "&")
            Photos(photosGet).Created = DecodeFacebookTimestamp(GetXMLData(phot, "created"))
            Photos(photosGet).Caption = GetXMLData(phot, "caption")
            Photos(photosGet).SmallSource = Replace(GetXMLData(phot, "src_small"), "&amp;", "&")
            Photos(photosGet).MediumSource = Replace(GetXMLData(phot, "src"), "&amp;", "&")
            Photos(photosGet).LargeSource = Replace(GetXMLData(phot, "src_big"), "&amp;", "&")
            photosGet += 1
            phot = GetXMLData(TempResult, "photo", photosGet)
        End While

    End Function

#End Region

#Region " Update API Calls "

    ''' <summary>
    ''' Sends the old ids comma-joined and reads back one id_map pair for each mapping. The function
    ''' name doubles as the counter, and IDMappings keeps one empty slot when none come back.
    ''' </summary>
    Public Function updateDecodeIDs(ByRef OldIDList() As String, ByRef IDMappings() As UpdateIDMapping) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, _
            uidstr As String = "", i As Integer, TempMap As String

        For i = 0 To OldIDList.Length - 1
            If i > 0 Then uidstr &= ","
            uidstr &= OldIDList(i)
        Next

        FuncParams.Add("ids", uidstr)

        TempResult = callRemoteMethod("facebook.update.decodeIDs", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        ReDim IDMappings(0)
        updateDecodeIDs = 0

        TempMap = Me.GetXMLData(TempResult, "id_map")
        While Not TempMap = ""
            ReDim Preserve IDMappings(updateDecodeIDs)
            IDMappings(updateDecodeIDs).OldID = Me.GetXMLData(TempMap, "old_id")
            IDMappings(updateDecodeIDs).NewID = Me.GetXMLData(TempMap, "new_id")
            updateDecodeIDs += 1
            TempMap = Me.GetXMLData(TempResult, "id_map", updateDecodeIDs)
        End While

    End Function
#End Region

#Region " User API Calls "

    ''' <summary>
    ''' Fetches one profile by wrapping the list form. It is True when at least one profile was
    ''' parsed, and Profile is the first of them.
    ''' </summary>
    Public Function usersGetInfo(ByVal UserID As String, ByRef Profile As FacebookProfile) As Boolean

        Me.ClearLastError()

        If Not m_LoggedIn Then Return False

        Dim prof(0) As FacebookProfile, uidlist(0) As String
        uidlist(0) = UserID

        If usersGetInfo(uidlist, prof) > 0 Then
            Profile = prof(0)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fetches profiles for several users. The ids are joined with commas and sent with a fixed
    ''' field list, and ProcessProfiles builds one FacebookProfile for each user element. Any
    ''' exception during parsing is swallowed and gives 0.
    ''' </summary>
    Public Function usersGetInfo(ByRef UserIDs() As String, ByRef Profiles() As FacebookProfile) As Integer

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String, FuncParams As New System.Collections.Specialized.NameValueCollection, UIDList As String = "", i As Integer

        For i = 0 To UserIDs.Length - 1
            If i > 0 Then UIDList &= ","
            UIDList &= UserIDs(i)
        Next

        FuncParams.Add("uids", UIDList)
        ' ProcessProfiles reads these names. A new field has to be added both here and there
        ' before it shows up in FacebookProfile.
        FuncParams.Add("fields", "uid,about_me,activities,affiliations,birthday,books,current_location,education_history,first_name,hometown_location,hs_info,interests,is_app_user,last_name,meeting_for,meeting_sex,movies,music,pic,pic_small,pic_big,political,profile_update_time,relationship_status,quotes,religion,sex,significant_other_id,tv,work_history,status,notes_count,wall_count")

        TempResult = callRemoteMethod("facebook.users.getInfo", FuncParams)

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            usersGetInfo = ProcessProfiles(TempResult, Profiles)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the inner text of the response element, which is the current session's user id. The
    ''' CurrentSession setter relies on it to restore m_UID.
    ''' </summary>
    Public Function usersGetLoggedInUser() As String

        Me.ClearLastError()

        If Not m_LoggedIn Then Return 0

        Dim TempResult As String

        TempResult = callRemoteMethod("facebook.users.getLoggedInUser")

        If Me.IsFacebookError(TempResult) Then
            Me.ParseFacebookError(TempResult)
            If m_UseExceptionBasedErrors Then Throw New Exception("A Facebook Error occured in the " & m_LastErrorFunction & " function. The error code returned was " & m_LastErrorNumber & "." & vbCrLf & vbCrLf & "From Facebook: " & Me.m_LastErrorMessage)
            Return 0
        End If

        Try
            usersGetLoggedInUser = GetXMLData(TempResult, "users_getLoggedInUser_response")
        Catch ex As Exception
            Return ""
        End Try

    End Function

#End Region

#Region "Private Helper Functions"

    ''' <summary>
    ''' Reads a count of seconds since 1970-01-01, treats it as UTC and returns local time. "86400"
    ''' becomes 1970-01-02 00:00 UTC converted to local time. An empty or non-numeric text returns
    ''' the bare epoch without conversion, which InfiniteSession also accepts.
    ''' </summary>
    Private Function DecodeFacebookTimestamp(ByVal Timestamp As String) As DateTime

        Dim Epoch As New DateTime(1970, 1, 1)

        If Timestamp = "" Then
            Return Epoch
        Else
            Try
                Return Epoch.AddSeconds(CDbl(Timestamp)).ToLocalTime
            Catch ex As Exception
                Return Epoch
            End Try
        End If

    End Function

    ''' <summary>
    ''' The reverse of DecodeFacebookTimestamp. The value is converted to UTC and its distance from
    ''' 1970-01-01 is given in seconds, so 1970-01-01 00:01:30 UTC becomes "90".
    ''' </summary>
    Private Function EncodeFacebookTimestamp(ByVal Timestamp As DateTime) As String

        Dim Epoch As New DateTime(1970, 1, 1), dateDiff As TimeSpan

        dateDiff = Timestamp.ToUniversalTime - Epoch

        ' TotalSeconds is a Double and is turned into text implicitly, so a DateTime with
        ' sub-second ticks yields a fraction such as "90.5".
        Return dateDiff.TotalSeconds

    End Function

    ''' <summary>
    ''' Finds an element by name with plain string search, without an XML parser, and returns its
    ''' inner text, nested markup and escapes included. SkipCount picks the n-th occurrence counted
    ''' from 0. It returns "" when the element is missing, self-closed or has no closing tag after
    ''' its start. Callers read a child by passing the parent's text back in, so
    ''' GetXMLData("&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;", "a") gives "&lt;b&gt;1&lt;/b&gt;".
    ''' </summary>
    Public Function GetXMLData(ByRef ResponseData As String, ByVal XMLElement As String, Optional ByVal SkipCount As Integer = 0) As String

        Dim NewResult As String, EndElement As String

        ' The self-closed form is checked across the whole reply, so one "<name/>" anywhere makes
        ' every lookup of that name return "".
        If Not InStr(ResponseData, "<" & XMLElement & "/>") = 0 Then 'The element is empty
            Return ""
        End If

        ' The element counts as present if any of the three forms appears: a bare open tag, an
        ' open tag with attributes, or a closing tag.
        If InStr(ResponseData, "<" & XMLElement & ">") = 0 And InStr(ResponseData, "<" & XMLElement & " ") = 0 And InStr(ResponseData, "</" & XMLElement & ">") = 0 Then 'Element can't be found
            Return ""
        End If

        ' The closing tag is fixed here, before XMLElement is overwritten with the open-tag prefix
        ' that the later searches use.
        EndElement = "</" & XMLElement & ">"

        ' The attribute form wins whenever it occurs anywhere in the reply; otherwise the bare
        ' "<name>" form is used.
        If Not InStr(ResponseData, "<" & XMLElement & " ") = 0 Then
            'In this case, we don't care about any extended properties in the XML tag.  Just find the end of the tag...
            XMLElement = "<" & XMLElement & " "
        ElseIf Not InStr(ResponseData, "<" & XMLElement & ">") = 0 Then
            XMLElement = "<" & XMLElement & ">"
        End If

        ' xx is the 1-based position where the next closing-tag search begins. Starting at 1 means
        ' SkipCount 0 searches from the top.
        Dim xx As Integer = 1

        NewResult = ResponseData

        Try
            'Iterate the loop for the number of elements that we're going to skip through right now.
            For i As Integer = 0 To SkipCount - 1
                ' Each pass jumps just past the next closing tag. For "<uid>1</uid><uid>2</uid>"
                ' with SkipCount 1, the closing tag is found at 7, xx becomes 7 + 6 = 13, and the
                ' text kept is "<uid>2</uid>".
                xx = InStr(xx, NewResult, EndElement) + Len(EndElement)
                If xx = 0 Then
                    'If we get zero during the loop for whatever reason then
                    'it indicates that there were are not enough elements to
                    'skip and therefore the element doesn't exist.
                    Return ""
                End If
            Next i

            'Cut off everything at the begining of the element.
            NewResult = Mid(NewResult, xx)

        Catch ex As Exception
            Return ""
        End Try

        'Make one last check to see if the element Is present In the XML
        If InStr(ResponseData, XMLElement) = 0 And InStr(ResponseData, EndElement) = 0 Then
            Return ""
        End If

        Try
            ' Only the bare form ends in ">"; the attribute form ends in a space and still has
            ' attributes to skip.
            If Right(XMLElement, 1) = ">" Then
                'This element doesn't have any extended properties
                'just looking for the end element tag now
                NewResult = Mid(NewResult, InStr(NewResult, XMLElement) + Len(XMLElement))
            Else
                'This element has extended properties.  We don't want to get any of those,
                'so we strip off the end of the opening tag '>' as well
                NewResult = Mid(NewResult, InStr(NewResult, XMLElement) + Len(XMLElement))
                ' Skips the rest of the opening tag. With "<uid type=\"x\">5</uid>", cutting "<uid
                ' " leaves "type=\"x\">5</uid>", and moving past ">" leaves "5</uid>".
                NewResult = Mid(NewResult, InStr(NewResult, ">") + 1)
            End If

            'Cut off everything at the back of the tag.
            NewResult = Mid(NewResult, 1, InStr(NewResult, EndElement) - 1)

        Catch ex As Exception
            ' With no closing tag after the start point, InStr gives 0, so Mid is asked for a
            ' negative length and throws; that case lands here and returns "".
            Return ""
        End Try

        ' The text runs up to the first matching closing tag. A same-named element nested inside
        ' is therefore cut at its own end.
        Return NewResult

    End Function

    ''' <summary>
    ''' Splits the reply into one text chunk for each user element, then fills one FacebookProfile
    ''' from each chunk. Lookups are made against that chunk alone, so fields can't come from a
    ''' neighbouring user. It returns the number of users found.
    ''' </summary>
    Private Function ProcessProfiles(ByRef Response As String, ByRef Profiles() As FacebookProfile) As Integer

        Dim UsersTemp(0) As String, TempXML As String = Response, TempCount As Integer = 0, i As Integer

        ' Each chunk starts one character before "<user>" and ends just before "</user>". The
        ' leading character does not affect GetXMLData.
        While Not InStr(TempXML, "<user>") = 0
            Dim temp_Users As String = Mid(TempXML, InStr(TempXML, "<user>") - 1)
            temp_Users = Mid(temp_Users, 1, InStr(temp_Users, "</user>") - 1)
            ReDim Preserve UsersTemp(TempCount)
            UsersTemp(TempCount) = temp_Users
            ' Moves past "</user>", which is 7 characters long, so that the next pass finds the
            ' following user.
            TempXML = Mid(TempXML, InStr(TempXML, "</user>") + 7)
            TempCount += 1
        End While

        ' With no users TempCount is 0, this creates an empty array (upper bound -1), the loop
        ' does not run, and 0 is returned.
        ReDim Profiles(TempCount - 1)
        For i = 0 To TempCount - 1
            Profiles(i) = New FacebookProfile
            'Populate Web Links
            Profiles(i).UserID = GetXMLData(UsersTemp(i), "uid")
            ' The links are built only from the uid, so they are filled even when the reply has
            ' nothing else for the user.
            Profiles(i).WebProfileLink = "http://www.facebook.com/profile.php?id=" & Profiles(i).UserID
            Profiles(i).WebPokeLink = "http://www.facebook.com/poke.php?id=" & Profiles(i).UserID
            Profiles(i).WebAddFriendLink = "http://www.facebook.com/addfriend.php?id=" & Profiles(i).UserID
            Profiles(i).WebSendMessageLink = "http://www.facebook.com/message.php?id=" & Profiles(i).UserID
            Profiles(i).WebPicturesOfUserLink = "http://www.facebook.com/photos.php?id=" & Profiles(i).UserID
            Profiles(i).WebPicturesByUserLink = "http://www.facebook.com/photo_search.php?id=" & Profiles(i).UserID
            Profiles(i).WebNotesByUserLink = "http://www.facebook.com/notes.php?id=" & Profiles(i).UserID

            'Get Strings
            Profiles(i).Firstname = GetXMLData(UsersTemp(i), "first_name")
            Profiles(i).Lastname = GetXMLData(UsersTemp(i), "last_name")
            Profiles(i).Birthday = GetXMLData(UsersTemp(i), "birthday")
            Profiles(i).FavoriteMovies = GetXMLData(UsersTemp(i), "movies")
            Profiles(i).FavoriteMusic = GetXMLData(UsersTemp(i), "music")
            Profiles(i).FavoriteBooks = GetXMLData(UsersTemp(i), "books")
            Profiles(i).Interests = GetXMLData(UsersTemp(i), "interests")
            Profiles(i).PoliticalViews = GetXMLData(UsersTemp(i), "political")
            Profiles(i).FavoriteQuotes = GetXMLData(UsersTemp(i), "quotes")
            Profiles(i).FavoriteTVShows = GetXMLData(UsersTemp(i), "tv")
            Profiles(i).AboutMe = GetXMLData(UsersTemp(i), "about_me")
            Profiles(i).Activities = GetXMLData(UsersTemp(i), "activities")
            Profiles(i).Religion = GetXMLData(UsersTemp(i), "religion")

            'Get boolean flags
            If GetXMLData(UsersTemp(i), "is_app_user") = "1" Then Profiles(i).IsApplicationUser = True

            'Get timestamps
            Profiles(i).ProfileUpdateTime = DecodeFacebookTimestamp(GetXMLData(UsersTemp(i), "profile_update_time"))

            'get numbers
            Dim UserWallCount As String = GetXMLData(UsersTemp(i), "wall_count")
            ' A missing count becomes 0, but a non-numeric count makes CInt throw, which
            ' usersGetInfo catches and turns into 0.
            If UserWallCount = "" Then Profiles(i).WallCount = 0 Else Profiles(i).WallCount = CInt(UserWallCount)
            Dim UserNotesCount As String = GetXMLData(UsersTemp(i), "notes_count")
            If UserNotesCount = "" Then Profiles(i).NotesCount = 0 Else Profiles(i).NotesCount = CInt(UserNotesCount)

            'Get enumerations
            Dim UserRelationshipStatus As String = GetXMLData(UsersTemp(i), "relationship_status")
            ' The match is exact and case-sensitive, so "single" would leave the field at
            ' Unspecified.
            If UserRelationshipStatus = "" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.Unspecified
            ElseIf UserRelationshipStatus = "Single" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.IsSingle
            ElseIf UserRelationshipStatus = "In a Relationship" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.InARelationship
            ElseIf UserRelationshipStatus = "In an Open Relationship" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.InAnOpenRelationship
            ElseIf UserRelationshipStatus = "Engaged" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.Engaged
            ElseIf UserRelationshipStatus = "Married" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.Married
            ElseIf UserRelationshipStatus = "It's Complicated" Then
                Profiles(i).RelationshipStatus = RelationshipStatus.ItsComplicated
            End If

            Profiles(i).SignificantOtherID = GetXMLData(UsersTemp(i), "significant_other_id")
            ' Picture URLs come back with "&amp;" escapes, which are undone here the same way as
            ' for photos.
            Profiles(i).PictureSmallURL = Replace(GetXMLData(UsersTemp(i), "pic_small"), "&amp;", "&")
            Profiles(i).PictureURL = Replace(GetXMLData(UsersTemp(i), "pic"), "&amp;", "&")
            Profiles(i).PictureBigURL = Replace(GetXMLData(UsersTemp(i), "pic_big"), "&amp;", "&")

            ' The meeting_sex list has sex children of its own, so it is cut out for this lookup.
            Dim UserSex As String = GetXMLData(Replace(UsersTemp(i), GetXMLData(UsersTemp(i), "meeting_sex"), "", 1, 1), "sex")
            ' The own-sex values are lowercase; any other non-empty text leaves Gender at its
            ' default of Unspecified.
            If UserSex = "male" Then
                Profiles(i).Gender = Gender.Male
            ElseIf UserSex = "female" Then
                Profiles(i).Gender = Gender.Female
            ElseIf UserSex = "" Then
                Profiles(i).Gender = Gender.Unspecified
            End If

            'get locations
            Profiles(i).HometownLocation = New LocationInfo
            ' Each location is created empty first. Its fields are set only when the element has
            ' content, and otherwise remain Nothing.
            Dim UserHometown As String = GetXMLData(UsersTemp(i), "hometown_location")
            If Not UserHometown = "" Then
                Profiles(i).HometownLocation.City = GetXMLData(UserHometown, "city")
                Profiles(i).HometownLocation.State = GetXMLData(UserHometown, "state")
                Profiles(i).HometownLocation.Country = GetXMLData(UserHometown, "country")
                Profiles(i).HometownLocation.ZipCode = GetXMLData(UserHometown, "zip")
            End If

            Profiles(i).CurrentLocation = New LocationInfo
            Dim UserCurrentLocation As String = GetXMLData(UsersTemp(i), "current_location")
            If Not UserCurrentLocation = "" Then
                Profiles(i).CurrentLocation.City = GetXMLData(UserCurrentLocation, "city")
                Profiles(i).CurrentLocation.State = GetXMLData(UserCurrentLocation, "state")
                Profiles(i).CurrentLocation.Country = GetXMLData(UserCurrentLocation, "country")
                Profiles(i).CurrentLocation.ZipCode = GetXMLData(UserCurrentLocation, "zip")
            End If

            'Get Affiliations
            Dim TempAffilations As String = GetXMLData(UsersTemp(i), "affiliations")
            ' Each affiliation found adds 1 to AffiliationCount and grows the array. The count is
            ' also the skip index for the next lookup, so the loop walks affiliation 0, 1, 2 and
            ' stops at the first empty result.
            If Not TempAffilations = "" Then
                Dim Affil As String = GetXMLData(TempAffilations, "affiliation")
                While Not Affil = ""
                    Dim tempAffiliation As New AffiliationInfo
                    tempAffiliation.NID = GetXMLData(Affil, "nid")
                    Dim TempName As String = GetXMLData(Affil, "type")
                    If TempName = "college" Then
                        tempAffiliation.AffiliationType = AffiliationType.College
                    ElseIf TempName = "high school" Then
                        tempAffiliation.AffiliationType = AffiliationType.HighSchool
                    ElseIf TempName = "work" Then
                        tempAffiliation.AffiliationType = AffiliationType.Work
                    ElseIf TempName = "region" Then
                        tempAffiliation.AffiliationType = AffiliationType.Geography
                    End If
                    tempAffiliation.Name = GetXMLData(Affil, "name")
                    tempAffiliation.Year = GetXMLData(Affil, "year")
                    tempAffiliation.Status = GetXMLData(Affil, "status")

                    ReDim Preserve Profiles(i).Affiliations(Profiles(i).AffiliationCount)
                    Profiles(i).Affiliations(Profiles(i).AffiliationCount) = tempAffiliation

                    Profiles(i).AffiliationCount += 1

                    Affil = GetXMLData(TempAffilations, "affiliation", Profiles(i).AffiliationCount)
                End While
            End If

            ' Affiliation entries carry their own status child. The whole affiliations block is
            ' cut out of the user's text here, after the affiliations were read, so that the
            ' status lookup below finds the user's status element.
            UsersTemp(i) = Mid(UsersTemp(i), 1, InStr(UsersTemp(i), "<affiliations")) & Mid(UsersTemp(i), InStr(UsersTemp(i), "</affiliations>") + 15)

            Profiles(i).CurrentStatus = New UserStatus
            ' The status element holds message and time children. The time becomes local time
            ' through DecodeFacebookTimestamp.
            Dim TempStatus As String = GetXMLData(UsersTemp(i), "status")
            If Not TempStatus = "" Then
                Profiles(i).CurrentStatus.Status = GetXMLData(TempStatus, "message")
                Profiles(i).CurrentStatus.UpdateTime = DecodeFacebookTimestamp(GetXMLData(TempStatus, "time"))
            End If

            ' Both schools are created even when hs_info is missing, so their fields then stay
            ' Nothing.
            Profiles(i).HighSchool1 = New SchoolInfo
            Profiles(i).HighSchool2 = New SchoolInfo
            Dim TempHS As String = GetXMLData(UsersTemp(i), "hs_info")
            If Not TempHS = "" Then
                Profiles(i).HighSchool1.Name = GetXMLData(TempHS, "hs1_name")
                Profiles(i).HighSchool1.ID = GetXMLData(TempHS, "hs1_id")
                Profiles(i).HighSchool1.GraduationYear = GetXMLData(TempHS, "grad_year")
                Profiles(i).HighSchool2.Name = GetXMLData(TempHS, "hs2_name")
                Profiles(i).HighSchool2.ID = GetXMLData(TempHS, "hs2_id")
                ' The reply has one grad_year shared by both schools. It is copied to the second
                ' school only when that school has a name.
                If Not Profiles(i).HighSchool2.Name = "" Then Profiles(i).HighSchool2.GraduationYear = GetXMLData(TempHS, "grad_year")
            End If

            ' Each recognised seeking text adds its bit with Or. A user seeking "Friendship" and
            ' "A Relationship" ends with 1 Or 2 = 3, and unknown texts add nothing.
            Dim TempLookingFor As String = GetXMLData(UsersTemp(i), "meeting_for")
            If Not TempLookingFor = "" Then
                Dim tempLF As String = GetXMLData(TempLookingFor, "seeking"), TempCount2 As Integer = 0
                While Not tempLF = ""
                    Select Case tempLF
                        Case "Friendship"
                            Profiles(i).LookingFor = Profiles(i).LookingFor Or LookingFor.Friendship
                        Case "Dating"
                            Profiles(i).LookingFor = Profiles(i).LookingFor Or LookingFor.Dating
                        Case "A Relationship"
                            Profiles(i).LookingFor = Profiles(i).LookingFor Or LookingFor.Relationship
                        Case "Random Play"
                            Profiles(i).LookingFor = Profiles(i).LookingFor Or LookingFor.RandomPlay
                        Case "Whatever I can get"
                            Profiles(i).LookingFor = Profiles(i).LookingFor Or LookingFor.WhateverICanGet
                    End Select
                    ' Repeated values do no harm, since Or with a bit already set leaves the value
                    ' unchanged. The loop ends when a lookup past the last seeking element returns
                    ' "".
                    tempLF = GetXMLData(TempLookingFor, "seeking", TempCount2)
                    TempCount2 += 1
                End While
            End If

            ' Same pattern for meeting_sex. Here the texts are capitalised ("Male", "Female"),
            ' unlike the lowercase own-sex values, and each match adds a Gender bit.
            Dim TempGender As String = GetXMLData(UsersTemp(i), "meeting_sex")
            If Not TempGender = "" Then
                Dim TempG As String = GetXMLData(TempGender, "sex"), TempCount2 As Integer = 0
                While Not TempG = ""
                    Select Case TempG
                        Case "Male" : Profiles(i).LookingForGenders = Profiles(i).LookingForGenders Or Gender.Male
                        Case "Female" : Profiles(i).LookingForGenders = Profiles(i).LookingForGenders Or Gender.Female
                    End Select
                    TempG = GetXMLData(TempGender, "sex", TempCount2)
                    TempCount2 += 1
                End While
            End If

            Dim TempEducation As String = GetXMLData(UsersTemp(i), "education_history")
            If Not TempEducation = "" Then
                Dim Education As String = GetXMLData(TempEducation, "education_info")
                While Not Education = ""
                    ' Concentrations are read from the entry's concentrations element. When that
                    ' element is missing, ctemp is "" and the inner lookup returns "" at once, so
                    ' no concentrations are added.
                    Dim schtemp As New SchoolInfo, ctemp As String = GetXMLData(Education, "concentrations"), _
                        ctmp As String = GetXMLData(ctemp, "concentration"), tempcount2 As Integer = 0
                    schtemp.Name = GetXMLData(Education, "name")
                    schtemp.GraduationYear = GetXMLData(Education, "year")
                    While Not ctmp = ""
                        schtemp.Concentrations &= ctmp & ", "
                        tempcount2 += 1
                        ctmp = GetXMLData(ctemp, "concentration", tempcount2)
                    End While
                    ' Drops the trailing ", ", so "Math, Physics, " becomes "Math, Physics"; with
                    ' none found it stays Nothing.
                    If Not schtemp.Concentrations = "" Then schtemp.Concentrations = Left(schtemp.Concentrations, Len(schtemp.Concentrations) - 2)
                    ' EducationCount is both the next free slot and the skip index for the
                    ' following education_info lookup.
                    ReDim Preserve Profiles(i).EducationInfo(Profiles(i).EducationCount)
                    Profiles(i).EducationInfo(Profiles(i).EducationCount) = schtemp
                    Profiles(i).EducationCount += 1
                    Education = GetXMLData(TempEducation, "education_info", Profiles(i).EducationCount)
                End While
            End If

            Dim TempWorkHistory As String = GetXMLData(UsersTemp(i), "work_history")
            If Not TempWorkHistory = "" Then
                Dim WorkItem As String = GetXMLData(TempWorkHistory, "work_info")
                While Not WorkItem = ""
                    ' One WorkInfo for each work_info element. Its location is created empty and
                    ' filled only when the entry has a location element.
                    Dim WorkItemtmp As New WorkInfo, lctmp As String
                    WorkItemtmp.CompanyName = GetXMLData(WorkItem, "company_name")
                    WorkItemtmp.Position = GetXMLData(WorkItem, "position")
                    WorkItemtmp.Description = GetXMLData(WorkItem, "description")
                    WorkItemtmp.Location = New LocationInfo
                    lctmp = GetXMLData(WorkItem, "location")
                    If Not lctmp = "" Then
                        WorkItemtmp.Location.City = GetXMLData(lctmp, "city")
                        WorkItemtmp.Location.State = GetXMLData(lctmp, "state")
                        WorkItemtmp.Location.Country = GetXMLData(lctmp, "country")
                        WorkItemtmp.Location.ZipCode = GetXMLData(lctmp, "zip")
                    End If
                    WorkItemtmp.StartDate = GetXMLData(WorkItem, "start_date")
                    WorkItemtmp.EndDate = GetXMLData(WorkItem, "end_date")
                    ' Grows WorkHistory by one for each entry, so after n entries its length
                    ' equals WorkHistoryCount.
                    ReDim Preserve Profiles(i).WorkHistory(Profiles(i).WorkHistoryCount)
                    Profiles(i).WorkHistory(Profiles(i).WorkHistoryCount) = WorkItemtmp
                    Profiles(i).WorkHistoryCount += 1
                    WorkItem = GetXMLData(TempWorkHistory, "work_info", Profiles(i).WorkHistoryCount)
                End While
            End If

        Next

        Return TempCount

    End Function

    ''' <summary>
    ''' Splits the reply into event chunks and fills one FacebookEvent from each. The RSVPStatus
    ''' passed in is copied onto every event. It returns the number of events, with an empty array
    ''' for none.
    ''' </summary>
    Private Function ProcessEvents(ByRef Response As String, ByRef Events() As FacebookEvent, Optional ByVal RSVPStatus As RSVPStatus = RSVPStatus.NotSpecified) As Integer

        Dim eventsTemp(0) As String, TempXML As String = Response, TempCount As Integer = 0, i As Integer

        While Not InStr(TempXML, "<event>") = 0
            Dim temp_event As String = Mid(TempXML, InStr(TempXML, "<event>") - 1)
            temp_event = Mid(temp_event, 1, InStr(temp_event, "</event>") - 1)
            ReDim Preserve eventsTemp(TempCount)
            eventsTemp(TempCount) = temp_event
            ' Skips past "</event>", 8 characters, to find the next event.
            TempXML = Mid(TempXML, InStr(TempXML, "</event>") + 8)
            TempCount += 1
        End While

        ' Zero events gives an array with upper bound -1, which is empty, and the loop below does
        ' not run.
        ReDim Events(TempCount - 1)
        For i = 0 To TempCount - 1
            Events(i) = New FacebookEvent
            Events(i).EID = Me.GetXMLData(eventsTemp(i), "eid")
            Events(i).Name = Me.GetXMLData(eventsTemp(i), "name")
            Events(i).TagLine = Me.GetXMLData(eventsTemp(i), "tagline")
            Events(i).NID = Me.GetXMLData(eventsTemp(i), "nid")
            Events(i).Host = Me.GetXMLData(eventsTemp(i), "host")
            Events(i).Description = Me.GetXMLData(eventsTemp(i), "description")
            Events(i).EventType = Me.GetXMLData(eventsTemp(i), "event_type")
            Events(i).EventSubtype = Me.GetXMLData(eventsTemp(i), "event_subtype")
            Events(i).Location = Me.GetXMLData(eventsTemp(i), "location")
            Events(i).SmallPicture = Me.GetXMLData(eventsTemp(i), "pic_small")
            Events(i).MediumPicture = Me.GetXMLData(eventsTemp(i), "pic")
            Events(i).LargePicture = Me.GetXMLData(eventsTemp(i), "pic_large")
            Events(i).StartTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(eventsTemp(i), "start_time"))
            Events(i).EndTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(eventsTemp(i), "end_time"))
            Events(i).UpdatedTime = Me.DecodeFacebookTimestamp(Me.GetXMLData(eventsTemp(i), "update_time"))
            Events(i).RSVP = RSVPStatus
            Dim TempVenue As String = Me.GetXMLData(eventsTemp(i), "venue")
            Events(i).Venue = New LocationInfo
            ' The venue fields are read only when a venue element has content; otherwise they stay
            ' Nothing.
            If Not TempVenue = "" Then
                Events(i).Venue.City = GetXMLData(eventsTemp(i), "city")
                Events(i).Venue.State = GetXMLData(eventsTemp(i), "state")
                Events(i).Venue.Country = GetXMLData(eventsTemp(i), "country")
            End If
            Events(i).Creator = Me.GetXMLData(eventsTemp(i), "creator")
        Next

        Return TempCount

    End Function

    ''' <summary>
    ''' Splits the reply into group chunks (moving 8 characters past each "&lt;/group&gt;") and
    ''' fills one FacebookGroup from each. It returns the number of groups, with an empty array for
    ''' none.
    ''' </summary>
    Private Function ProcessGroups(ByRef Response As String, ByRef Groups() As FacebookGroup) As Integer

        Dim groupsTemp(0) As String, TempXML As String = Response, TempCount As Integer = 0, i As Integer

        While Not InStr(TempXML, "<group>") = 0
            Dim temp_Group As String = Mid(TempXML, InStr(TempXML, "<group>") - 1)
            temp_Group = Mid(temp_Group, 1, InStr(temp_Group, "</group>") - 1)
            ReDim Preserve groupsTemp(TempCount)
            groupsTemp(TempCount) = temp_Group
            TempXML = Mid(TempXML, InStr(TempXML, "</group>") + 8)
            TempCount += 1
        End While

        ReDim Groups(TempCount - 1)
        For i = 0 To TempCount - 1
            Groups(i) = New FacebookGroup
            Groups(i).GID = Me.GetXMLData(groupsTemp(i), "gid")
            Groups(i).Name = Me.GetXMLData(groupsTemp(i), "name")
            Groups(i).NID = Me.GetXMLData(groupsTemp(i), "nid")
            Groups(i).Description = Me.GetXMLData(groupsTemp(i), "description")
            Groups(i).GroupType = Me.GetXMLData(groupsTemp(i), "group_type")
            Groups(i).GroupSubType = Me.GetXMLData(groupsTemp(i), "group_subtype")
            Groups(i).RecentNews = Me.GetXMLData(groupsTemp(i), "recent_news")
            Groups(i).UpdatedTime = Me.DecodeFacebookTimestamp(GetXMLData(groupsTemp(i), "update_time"))
            Groups(i).Office = Me.GetXMLData(groupsTemp(i), "office")
            Groups(i).Website = Me.GetXMLData(groupsTemp(i), "website")
            Groups(i).SmallPicture = Me.GetXMLData(groupsTemp(i), "pic_small")
            Groups(i).MediumPicture = Me.GetXMLData(groupsTemp(i), "pic")
            Groups(i).LargePicture = Me.GetXMLData(groupsTemp(i), "pic_large")
            Dim venue As String = Me.GetXMLData(groupsTemp(i), "venue")
            Groups(i).Venue = New LocationInfo
            ' The street, city, state and country fields are filled only when the group has a
            ' venue element with content.
            If Not venue = "" Then
                Groups(i).Venue.Street = Me.GetXMLData(groupsTemp(i), "street")
                Groups(i).Venue.City = Me.GetXMLData(groupsTemp(i), "city")
                Groups(i).Venue.State = Me.GetXMLData(groupsTemp(i), "state")
                Groups(i).Venue.Country = Me.GetXMLData(groupsTemp(i), "country")
            End If
            Groups(i).Creator = Me.GetXMLData(groupsTemp(i), "creator")
        Next

        Return TempCount

    End Function

    ''' <summary>
    ''' Adds the shared arguments, signs them, posts them as a form to My.Settings.ServerURL and
    ''' returns the reply decoded as text. Any failure while signing or posting returns "". Callers
    ''' see that as a reply with no data and no error element.
    ''' </summary>
    Private Function callRemoteMethod(ByVal MethodName As String, Optional ByVal Parameters As System.Collections.Specialized.NameValueCollection = Nothing, Optional ByVal UseSSL As Boolean = True) As String

        Dim webClient As WebClient, FinalSig As String, byteParams() As Byte
        ' Callers that need no arguments pass nothing, and a fresh collection is made here so the
        ' shared arguments have somewhere to go.
        If Parameters Is Nothing Then Parameters = New System.Collections.Specialized.NameValueCollection
        ' Rnd is in [0, 1), so CInt(Rnd() * 10) is 0 to 10 and each step is 1 to 11. For example,
        ' Rnd = 0.34 gives CInt(3.4) = 3 and a step of 4, so call_id only grows.
        m_RequestNumber += 1 + CInt(Rnd() * 10)
        ' The collection is a reference, so these keys land in the caller's own collection too.
        ' Passing the same collection to a second call would give each shared key a second value.
        Parameters.Add("api_key", m_APIKey)
        Parameters.Add("method", MethodName)
        Parameters.Add("session_key", m_SessionKey)
        Parameters.Add("call_id", m_RequestNumber)
        Parameters.Add("v", "1.0")
        Try
            FinalSig = GenerateSignature(Parameters)
        Catch ex As Exception
            ' A signing failure returns an empty response. Callers see no error element and no
            ' data, so they report zero results or failure.
            Return ""
        End Try

        ' sig is added only after signing, so it is not part of the text it signs.
        Parameters.Add("sig", FinalSig)

        Dim requestString As String = ""

        Dim fulldata As Byte(), resultstr As String, counter As Integer

        webClient = New WebClient()

        ' Builds "key=value&key=value". Only the values are URL-encoded (a space becomes "+"); the
        ' keys are plain ASCII names.
        For counter = 0 To Parameters.Count - 1
            If Not requestString = "" Then requestString &= "&"
            requestString &= Parameters.Keys.Item(counter) & "=" & WebUtility.UrlEncode(Parameters.Item(counter))
        Next

        webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        ' ASCII is enough because URL encoding leaves only ASCII characters in the request.
        byteParams = System.Text.Encoding.ASCII.GetBytes(requestString)

        Try
            ' None of the calls in this class passes UseSSL, so they use the https address by
            ' default.
            If UseSSL = False Then
                fulldata = webClient.UploadData("http://" & My.Settings.ServerURL, "POST", byteParams)
            Else
                fulldata = webClient.UploadData("https://" & My.Settings.ServerURL, "POST", byteParams)
            End If
        Catch e As System.Exception
            ' A network or HTTP failure returns "". authGetSession and notificationsGet check for
            ' that directly; the others simply find no data in it.
            Return ""
        End Try

        ' The response is decoded as UTF-8, the encoding the service sends.
        resultstr = System.Text.Encoding.UTF8.GetString(fulldata)

        Return resultstr

    End Function

    ''' <summary>
    ''' Signs the request: it sorts the argument names, joins each name=value pair with no
    ''' separator, appends the secret and returns the MD5 hash as 32 lowercase hex digits. For the
    ''' arguments api_key=abc and v=1.0, the text hashed is "api_key=abcv=1.0" followed by the
    ''' secret.
    ''' </summary>
    Private Function GenerateSignature(ByRef Parameters As System.Collections.Specialized.NameValueCollection) As String

        ' The array is one slot longer than the argument count, so its last slot starts as
        ' Nothing. Array.Sort puts Nothing first, and the empty-name test below skips it because
        ' Nothing = "" is True in VB.
        Dim indexList(Parameters.Count) As String, i As Integer, temp_hex As String

        For i = 0 To Parameters.Count - 1
            indexList(i) = Parameters.Keys.Item(i)
        Next

        ' Sorting makes the signature independent of the order in which the arguments were added.
        Array.Sort(indexList)

        Dim SignString As String = ""

        For i = 0 To indexList.Length - 1
            If Not indexList(i) = "" Then SignString &= indexList(i) & "=" & Parameters.Item(indexList(i))
        Next

        ' Trim works on the whole joined text, so only spaces at its very start or end are
        ' removed.
        SignString = Trim(SignString & m_Secret)

        Dim SessionMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim FinalSig As String = ""

        Dim data() As Byte, result() As Byte

        data = System.Text.Encoding.UTF8.GetBytes(SignString)

        result = SessionMD5.ComputeHash(data)

        For i = 0 To result.Length - 1
            ' Hex gives uppercase digits with no leading zero, so byte 10 yields "A", which is
            ' padded to "0A" and ends up "0a" after ToLower. Sixteen bytes give 32 characters.
            temp_hex = Hex(result(i))
            If Len(temp_hex) < 2 Then temp_hex = "0" & temp_hex
            FinalSig &= temp_hex
        Next

        Return FinalSig.ToLower

    End Function

    ''' <summary>
    ''' An error reply is recognised by an opening "&lt;error_response " tag followed by a space,
    ''' that is, one carrying attributes. Without it the function returns its default False, which
    ''' also covers an empty reply.
    ''' </summary>
    Private Function IsFacebookError(ByRef Response As String) As Boolean

        If Not InStr(Response, "<error_response ") = 0 Then Return True

    End Function

    ''' <summary>
    ''' Called at the start of each API method, so the error properties describe only the latest
    ''' call.
    ''' </summary>
    Private Sub ClearLastError()
        m_LastErrorNumber = 0
        m_LastErrorFunction = ""
        m_LastErrorMessage = ""
        m_FunctionLastError = False
    End Sub

    ''' <summary>
    ''' Copies the code, message and failing method from an error reply into the error fields, then
    ''' sets ErrorReturned. A reply that is not an error leaves the fields as they are.
    ''' </summary>
    Private Sub ParseFacebookError(ByRef Response As String)

        If Not IsFacebookError(Response) Then Exit Sub

        ' CInt needs a numeric error_code; the exception from non-numeric text is not caught here.
        m_LastErrorNumber = CInt(GetXMLData(Response, "error_code"))
        m_LastErrorMessage = GetXMLData(Response, "error_msg")

        ' Walks the arg entries by skip index until it finds the one whose key is "method". If
        ' there is none, the loop stops at the first empty lookup and LastErrorFunction stays "".
        Dim argtmp As String = GetXMLData(Response, "arg"), i As Integer = 0
        While Not argtmp = ""
            If GetXMLData(argtmp, "key") = "method" Then
                m_LastErrorFunction = GetXMLData(argtmp, "value")
                Exit While
            End If
            i += 1
            argtmp = GetXMLData(Response, "arg", i)
        End While

        m_FunctionLastError = True

    End Sub

#End Region

End Class
