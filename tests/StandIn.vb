''' <summary>
''' Points the client at the stand-in service (stubs/facebook, started by stubs/facebook/start)
''' and holds the application that its data.json names.
''' </summary>
Friend Module StandIn

    Public Const APIKey As String = "81ef3b2c98499f7cbfb922273f54dc58"
    Public Const Secret As String = "6b4e6f2b9da43acd258b956513a320f8"
    Public Const ServerURL As String = "localhost:8443/restserver.php"

    ''' <summary>
    ''' Runs once, before the first client: Mono's settings do not load safely from several
    ''' threads at once.
    ''' </summary>
    Sub New()
        Global.FBAppSample.My.MySettings.Default("ServerURL") = ServerURL
    End Sub

    Public Function NewClient(ByVal Secret As String) As FacebookRestClient
        Return New FacebookRestClient(APIKey, Secret)
    End Function

    ''' <summary>
    ''' Each item as Show gives it, joined by spaces, so that a whole list is checked at once.
    ''' </summary>
    Public Function Listed(Of T)(ByVal Items() As T, ByVal Show As Func(Of T, String)) As String
        Dim found As String = ""
        For i As Integer = 0 To Items.Length - 1
            found &= Show(Items(i)) & " "
        Next
        Return Trim(found)
    End Function

    ''' <summary>
    ''' Signs in as the program does: a token, then the session for it.
    ''' </summary>
    Public Function SignedInClient() As FacebookRestClient
        Dim fb As FacebookRestClient = NewClient(Secret)
        fb.authCreateToken()
        fb.authGetSession()
        Return fb
    End Function

End Module
