''' <summary>The sign-in page's own rules, through the running site.</summary>
Public Class SignInPageTests

    <Fact>
    Public Sub OpeningTheSiteShowsTheSignInPageWithTheDomainsFromTheDatabase()
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/")
        ' A session that has not signed in is redirected from "/" to the sign-in page, carrying
        ' the query string with it.
        Assert.StartsWith("/logins/googlead.aspx", b.Url)
        Assert.Matches("<title>\s*Sign In\s*</title>", b.Html)
        Assert.Contains(">Sign in with Google Authenticator</span>", b.Html)
        ' The options follow the domain query's order, with the default domain first. An empty key
        ' then stands for a local account, and every label ends in a backslash.
        Assert.Contains("<option value=""CORP"" selected=""selected"">CORP\</option><option value=""LAB"">LAB\</option><option value="""">Local Login Account\</option></select>", b.Html)
    End Sub

    <Fact>
    Public Sub MaintenanceModeShowsANoticeInsteadOfThePage()
        ' WithSetting restores MaintenanceMode in a Finally block, so other tests never see it.
        ' Because the check ends the response, Html holds only the notice.
        Browser.WithSetting("MaintenanceMode", True,
            Sub() Assert.Equal("This site is down for maintenance. Please try again later.", New Browser("alice", "alice-pw").Open("/").Html))
    End Sub

    <Fact>
    Public Sub ANameWithoutAnAccountFails()
        ' An unknown name gets the same message as a wrong password.
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "nobody", "alice-pw", "123456")
        Assert.Equal("Login failed - please check user name and password", b.Status)
    End Sub

    <Fact>
    Public Sub AnEmptyVerificationCodeFails()
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "alice-pw", "")
        Assert.Equal("Login failed - please enter Verification Code", b.Status)
    End Sub

    <Fact>
    Public Sub RepeatedFailuresLockTheSessionOut()
        ' The failure count lives in the session, so these attempts must all go through the same
        ' Browser and its cookies.
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/")
        For Attempt As Integer = 1 To 4
            Assert.Equal("Login failed - please check user name and password", b.SignIn("", "nobody", "x", "123456").Status)
        Next
        Dim LoadedForm As String = b.Html
        Assert.Equal("/error/bruteforcelockout.aspx", b.SignIn("", "nobody", "x", "123456").Url)
        ' Once locked out, even a plain GET of the sign-in page is sent to the lockout page.
        Assert.Equal("/error/bruteforcelockout.aspx", b.Open("/logins/googlead.aspx").Url)

        ' The form loaded before the lockout still posts, and right credentials do not sign in. The
        ' code is the next step's, which no other test uses.
        b.Html = LoadedForm
        ' Url is reset as well, because PostBack posts to Url and the previous request left it on
        ' the lockout page.
        b.Url = "/logins/googlead.aspx"
        Assert.Equal("/error/bruteforcelockout.aspx", b.SignIn("", "carol", "carol-pw", Browser.Code("UJBRPPXMBL73Q3OY", 1)).Url)
    End Sub

    <Fact>
    Public Sub APostbackInAnExpiredSessionStartsAgain()
        ' The new Browser has no session cookie, so its session has no BuildNo. The Html borrowed
        ' from another Browser supplies the form fields for the postback.
        Dim Expired As New Browser("alice", "alice-pw") With {.Html = New Browser("alice", "alice-pw").Open("/").Html, .Url = "/logins/googlead.aspx"}
        Assert.Equal("/", Expired.SignIn("", "alice", "alice-pw", "123456").Url)
    End Sub

    <Fact>
    Public Sub AnotherAuthenticationOptionSendsTheSessionToItsPage()
        ' The query string passed to "/" is carried onto the page chosen by the other option.
        Browser.WithSetting("AuthenticateUsingOption", "5",
            Sub() Assert.Equal("/logins/google.aspx?ReturnTo=x", New Browser("alice", "alice-pw").Open("/?ReturnTo=x").Url))
    End Sub

    <Fact>
    Public Sub TheRememberedDomainIsPreselected()
        ' The empty code makes this sign-in fail, yet the LAB choice is still remembered and
        ' preselected on the next load.
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("LAB", "alice", "alice-pw", "")
        Assert.Contains("<option value=""LAB"" selected=""selected"">", b.Open("/").Html)
    End Sub

    <Fact>
    Public Sub AnAccountWithoutAKeyIsSentToCreateOne()
        ' Bob has no Google key, whether he is the Windows logon or the name typed in. Both paths
        ' keep the x=1 query string and add NavFrom=googlead.
        Assert.Equal("/logins/creategoogletfsecretkey.aspx?x=1&NavFrom=googlead", New Browser("bob", "bob-pw").Open("/?x=1").Url)
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/?x=1").SignIn("", "bob", "bob-pw", "123456")
        Assert.Equal("/logins/creategoogletfsecretkey.aspx?x=1&NavFrom=googlead", b.Url)
    End Sub

    <Fact>
    Public Sub SixTimerTicksPutTheStatusBackToAwaitingLogin()
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "nobody", "x", "123456")
        ' After a failure, each of the first five Timer1 postbacks keeps the failure status. The
        ' sixth tick puts the status back to awaiting login.
        For Tick As Integer = 1 To 5
            Assert.StartsWith("Login failed", b.PostBack("Timer1").Status)
        Next
        Assert.Equal("Status: Awaiting Login", b.PostBack("Timer1").Status)
    End Sub

End Class
