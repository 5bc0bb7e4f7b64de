Public Class frmSample

    Private Sub frmSample_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '' Give focus to the API key text box
        Me.txtAPIKey.Focus()
    End Sub

    Private Sub cmdGetInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetInfo.Click
        '' Create the facebook api object
        Dim strAPIKey As String = txtAPIKey.Text
        ' Both values must be non-empty before any network call.
        Dim strSecret As String = txtSecret.Text


        '' Do we have the API key and secret ?
        If txtAPIKey.Text = "" Or txtSecret.Text = "" Then

            ' Nope, we could not access them
            MsgBox("You must enter your API Key and Secret in order to use this sample.", _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Facebook Sample Application")

            Exit Sub
        End If

        ' The token must exist before UserLogonURL, and authGetSession only works after the user
        ' signs in, so this order of steps is required.
        Dim fb As New FacebookRestClient(strAPIKey, strSecret)
        '' Get the Auth token for the session
        fb.authCreateToken()
        '' Launch the login
        Process.Start(fb.UserLogonURL)

        '' Wait for the user to log in
        MsgBox("Once you have logged into Facebook in the web browser window that was just opened, click OK to continue.", _
            MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Facebook Sample Application")

        '' Get the current session and session key
        If Not fb.authGetSession("") Then

            '' Error
            MsgBox("The session failed to authenticate. The returned error number was " & fb.LastErrorNumber, _
                MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Facebook Sample Application")

            Exit Sub
        End If

        '' Get information for the current user
        Dim fbInfo As FacebookRestClient.FacebookProfile
        fbInfo = New FacebookRestClient.FacebookProfile

        '' Get the information for the current user
        If Not fb.usersGetInfo(fb.CurrentUserID, fbInfo) Then

            '' Error getting the user's information
            MsgBox("The profile for the current user could not be retrieved. The returned error number was " & fb.LastErrorNumber, _
                MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Facebook Sample Application")

            Exit Sub
        End If

        '' Display the information we got back
        lblUserID.Text = fb.CurrentUserID
        ' If both names are empty this shows a single space.
        lblFullName.Text = fbInfo.Firstname & " " & fbInfo.Lastname
        ' Only City is checked. When it is empty the label is cleared, so no text from an earlier
        ' click stays.
        If fbInfo.HometownLocation.City <> "" Then
            lblHomeTown.Text = fbInfo.HometownLocation.City & ", " & fbInfo.HometownLocation.State
        Else
            lblHomeTown.Text = ""
        End If

        ' The picture box loads the image from this address and stretches it to 84 by 87.
        imgProfile.ImageLocation = fbInfo.PictureURL

        '' Shut down the object
        fb = Nothing

    End Sub
End Class
