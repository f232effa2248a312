''' <summary>Active Directory accounts, against the Samba domain controller of start.sh.</summary>
Public Class ActiveDirectorySignInTests

    <Fact>
    Public Sub AnADAccountSignsInFromTheDomainList()
        ' The Basic credentials stand in for the Windows logon. "CORP" is the domain list key, and
        ' the code comes from the account's sample key, so the sign-in lands back on "/".
        Dim b As Browser = New Browser("corp\jdoe", "Jdoe-pass1").Open("/").SignIn("CORP", "jdoe", "Jdoe-pass1", Browser.Code("CHB3K4G34EDZKAPZ"))
        Assert.Equal("/", b.Url)
        Assert.Contains("Signed in as corp\jdoe", b.Open("/").Html)
    End Sub

    <Fact>
    Public Sub AnADAccountSignsInByItsUserPrincipalName()
        Browser.WithSetting("ShowDomainsLoginScreens", False,
            Sub()
                Dim b As Browser = New Browser("corp\jsmith", "Jsmith-pass1").Open("/")
                ' With ShowDomainsLoginScreens off, no domain list is rendered. SignIn therefore
                ' gets Nothing and posts UserID2, and the UserPrincipalName has to resolve to
                ' corp\jsmith for the label to match.
                Assert.DoesNotContain("<select", b.Html)
                b.SignIn(Nothing, "jsmith@corp.local", "Jsmith-pass1", Browser.Code("WQLZ3ZUXTFRMEUES"))
                Assert.Equal("/", b.Url)
                Assert.Contains("Signed in as corp\jsmith", b.Open("/").Html)
            End Sub)
    End Sub

    <Fact>
    Public Sub AWrongADPasswordFailsAndCounts()
        Dim b As Browser = New Browser("corp\jdoe", "Jdoe-pass1").Open("/")
        ' Each of four wrong passwords gives the AD failure message. The fifth failure in the same
        ' session is sent to the lockout page instead.
        For Attempt As Integer = 1 To 4
            Assert.Equal("Login failed - please check AD user name and password", b.SignIn("CORP", "jdoe", "wrong", "123456").Status)
        Next
        Assert.Equal("/error/bruteforcelockout.aspx", b.SignIn("CORP", "jdoe", "wrong", "123456").Url)
    End Sub

    <Fact>
    Public Sub ADomainWithoutAnLdapPathFails()
        ' By the test's name, LAB has no LDAP path, so the reported failure is the directory
        ' query's rather than a password or code message.
        Dim b As Browser = New Browser("lab\mlee", "Mlee-pass1").Open("/").SignIn("LAB", "mlee", "Mlee-pass1", "123456")
        Assert.Equal("Login failed - error querying Active Directory", b.Status)
    End Sub

End Class
