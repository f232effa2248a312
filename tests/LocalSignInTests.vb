''' <summary>Local accounts: password and Google Authenticator code.</summary>
Public Class LocalSignInTests

    <Fact>
    Public Sub ALocalAccountSignsInAndItsCodeCannotBeUsedAgain()
        ' The code is computed once and used for both sign-ins. GoogleTOTP remembers the last
        ' accepted step for each key, so the second attempt is refused as a reuse.
        Dim Code As String = Browser.Code("IOUVZZVHPUAB3ISO")
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "alice-pw", Code)
        Assert.Equal("/", b.Url)
        Assert.Contains("Signed in as alice", b.Open("/").Html)
        ' The success audit row quotes the UserID inside its Description, which is why the LIKE
        ' pattern looks for 'alice' with its quotes.
        Assert.NotNull(Browser.Query("SELECT AuditID FROM Auditing WHERE ActivityType = 'Login Attempt Succeeded' AND Description LIKE @p0", "%'alice'%"))
        ' UpdateLastLoginDate sets the column from NOW(), so after a sign-in it reads back as a
        ' DateTime rather than DBNull.
        Assert.IsType(Of DateTime)(Browser.Query("SELECT LastLoginDate FROM UserAccounts WHERE UserID = 'alice'"))

        b = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "alice-pw", Code)
        Assert.Equal("Login failed - You cannot use the same validation code more than once", b.Status)
    End Sub

    <Fact>
    Public Sub AWrongCodeFails()
        ' Adding one and wrapping modulo 1000000 gives a different six-digit code. For example,
        ' 123456 becomes 123457 and 999999 wraps to 000000.
        Dim WrongCode As String = ((CInt(Browser.Code("IOUVZZVHPUAB3ISO")) + 1) Mod 1000000).ToString("000000")
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "alice-pw", WrongCode)
        Assert.Equal("Login failed - Google Verification Code is incorrect", b.Status)
    End Sub

    <Fact>
    Public Sub AnEmptyPasswordFails()
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "", "123456")
        ' An empty password gets its own status text, which differs from the one for a wrong
        ' password.
        Assert.Equal("Status: Incorrect UserName or Password", b.Status)
    End Sub

    <Fact>
    Public Sub AWrongPasswordFails()
        Dim b As Browser = New Browser("alice", "alice-pw").Open("/").SignIn("", "alice", "wrong", "123456")
        Assert.Equal("Login failed - please check user name and password", b.Status)
    End Sub

    <Fact>
    Public Sub AnAccountWhoseResetIsDueIsSentToResetItsPassword()
        ' The HandshakeRequestID query string given to "/" has to survive the sign-in page and
        ' reach the reset page unchanged.
        Dim b As Browser = New Browser("carol", "carol-pw").Open("/?HandshakeRequestID=42").SignIn("", "carol", "carol-pw", Browser.Code("UJBRPPXMBL73Q3OY"))
        Assert.Equal("/logins/resetpassword.aspx?HandshakeRequestID=42", b.Url)
    End Sub

End Class
