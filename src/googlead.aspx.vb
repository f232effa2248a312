' Runs a two-stage login form that takes a user name, password and time-based verification code,
' for either a directory account (picked domain, typed domain\name, or user principal name) or a
' local account. On first load, Page_Load checks session preconditions and sends the user to the
' page for the configured authentication option. It fills the domain picker from the stored
' domains and the last-used domain cookie, and sends users without a stored secret key to a
' key-creation page. LogonButton_Click only resolves the user name into Session("UserID") and
' checks that the inputs are present; the password and code are checked later in
' LogonButton2_Click, through AuthenticateAD or AuthenticateLocalLoginAccount, each ending in
' AuthenticateGoogleVerificationCode. After each failure alert, LoginFailureCount is compared with
' BruteForceAttempts to trigger the lockout redirect, and Timer1 clears the red status message
' after six ticks.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Drawing
Imports System.Configuration
Imports Telerik.Web.UI
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports Passwordstate

Partial Class logins_googlead
    Inherits System.Web.UI.Page

    ' Kept in the view state, so each page's timer counts its own ticks.
    Public Property Counter As Integer
        Get
            ' CInt of a missing view state entry gives 0, so the first read on a new page starts
            ' the count at zero.
            Return CInt(ViewState("Counter"))
        End Get
        Set(ByVal value As Integer)
            ViewState("Counter") = value
        End Set
    End Property

#Region "Page Events"

    ''' <summary>
    ''' All setup runs only on the first request; postbacks keep the control values and picker items
    ''' through view state. Each Response.Redirect here ends the response, so the steps after a
    ''' redirect do not run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            ' The timeout is in minutes, so 1440 keeps this session alive for one day from here
            ' on.
            Session.Timeout = 1440

            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            SystemSetting.CheckMaintenanceModeStatus(False)

            ' Session values are compared late-bound, and a missing value equals "" in VB string
            ' comparison, so both an absent and an empty value send the user back to the root.
            If Session("BuildNo") = "" Then
                Response.Redirect("/")
            End If

            If Session("UserID") = "" Then
                Response.Redirect("/")
            End If

            ' Runs after the session checks. Every option except "2" (and any unlisted value)
            ' leaves this page with the query string carried over.
            CheckCorrectAuthenticationPage()

            ' A session that has already reached the failure limit never sees the form.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            If Session("ShowDomainsLoginScreens") = True Then
                ShowDomains.Visible = True
                HideDomains.Visible = False

                ' Check if they had a previous cookie entry
                Dim CookieDomain As String = ""

                ' This cookie is written by LogonButton_Click and lasts one month, so the picker
                ' reopens on the last domain used.
                Dim cookie As HttpCookie = Request.Cookies("PasswordstateLoginDomain")
                If Not cookie Is Nothing Then
                    CookieDomain = cookie("ADDomainNetBIOS")
                End If

                ' An indexer on a cookie returns Nothing when the key is absent. QueryADDomains
                ' calls ToLower on its argument, so Nothing must not be passed.
                If Not CookieDomain Is Nothing Then
                    QueryADDomains(CookieDomain)
                Else
                    QueryADDomains("")
                End If

                UserID.Focus()
            Else
                ShowDomains.Visible = False
                HideDomains.Visible = True
                UserID2.Focus()

            End If

            ' Pre-fills the user name already in session. With the picker shown, only the part
            ' after the backslash goes in the box, because the domain comes from the picker:
            ' "corp\jsmith" splits into {"corp","jsmith"} and "jsmith" is shown.
            If Session("AutoPopManualUserID") = True Then
                If Session("ShowDomainsLoginScreens") = True Then
                    Dim s As String = Session("UserID")
                    Dim sArray() As String = s.Split("\"c)

                    If Session("UserID").ToString.Contains("\") = False Then
                        UserID.Text = Session("UserID")
                    Else
                        UserID.Text = sArray(1)
                    End If
                Else
                    UserID2.Text = Session("UserID")
                End If

                Password.Focus()
            Else
                If Session("ShowDomainsLoginScreens") = True Then
                    UserID.Focus()
                Else
                    UserID2.Focus()
                End If
            End If

            ' Looks up the secret key for the user held in Session("UserID"). If there is none,
            ' the user is redirected to the key-creation page, with NavFrom=googlead appended to
            ' the current query string.
            If CheckGoogleTFSecretKeyExists() = False Then
                System.Web.HttpContext.Current.Response.Redirect("/logins/creategoogletfsecretkey.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString & "&NavFrom=googlead", True)
            End If

            ' Session text is HTML-encoded before it reaches the title and the label.
            Page.Title = System.Web.HttpUtility.HtmlEncode(Session("PageTitle"))
            DialogTitleLabel.Text = System.Web.HttpUtility.HtmlEncode(Session("DialogTitle"))

            ' The logo source is replaced only when a file name is configured; otherwise the
            ' markup's own source stays.
            If Session("DialogLogoFileName").ToString() <> "" Then
                Logo.Attributes("src") = "/images/logos/" & Session("DialogLogoFileName").ToString()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Adds one picker item per stored domain (text "NAME\", value the NetBIOS name), then a final
    ''' "Local Login Account\" item with an empty value. Because items are added in row order, a
    ''' row's loop position is also its item index. With domains CORP and SALES and cookie "sales",
    ''' SALES matches at index 1. With cookie "Local Login Account", no domain matches, so index 2
    ''' (the local item) is selected.
    ''' </summary>
    Public Sub QueryADDomains(ByVal CookieDomain As String)

        Dim DomainCount As Integer = 0
        Dim dt As New DataTable
        Dim ConcatNetBios As String = ""
        Dim SelectedDomainIndex As Integer = 0
        Dim CheckDomain As Boolean = False

        ' Rows come back in the order the picker shows them, and row positions are used directly
        ' as item indexes below.
        dt = ActiveDirectory.QueryADDomainsSortedDefaultDomain("True")

        If dt.Rows.Count > 0 Then

            For Each dr As DataRow In dt.Rows

                Dim DomainItem As SearchContextItem
                DomainItem = New SearchContextItem(dr("ADDomainNetBIOS").ToString & "\", dr("ADDomainNetBIOS").ToString)
                UserID.SearchContext.Items.Add(DomainItem)

                ' The comparison ignores case on both sides, so a cookie value stored in any case
                ' still finds its domain.
                If CookieDomain.ToLower() = dr("ADDomainNetBIOS").ToString().ToLower() Then
                    SelectedDomainIndex = DomainCount
                    CheckDomain = True
                End If

                ' Counts the domain items added. After the loop it equals the index of the local
                ' item that follows them.
                DomainCount = DomainCount + 1

            Next
        End If
        ' The table is only read here, so it is released before the picker is finished.
        dt.Dispose()

        Dim LocalItem As SearchContextItem
        LocalItem = New SearchContextItem("Local Login Account\", "")
        UserID.SearchContext.Items.Add(LocalItem)

        ' With an empty cookie, the picker keeps its default selection. A non-empty cookie that
        ' names no listed domain falls back to the local item.
        If CookieDomain <> "" Then
            If CheckDomain Then
                UserID.SearchContext.SelectedIndex = SelectedDomainIndex
            Else
                SelectedDomainIndex = DomainCount
                UserID.SearchContext.SelectedIndex = SelectedDomainIndex
            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps the configured authentication option to its login page and carries the query string
    ''' over. Only "2", and values not listed (a missing one included), fall through and keep the
    ''' user on this page. Each redirect ends the response.
    ''' </summary>
    Public Sub CheckCorrectAuthenticationPage()
        Dim pMode As String = Session("AuthenticateUsingOption")
        Select Case pMode
            Case "1" ' Authenticate with Active Directory Account
                System.Web.HttpContext.Current.Response.Redirect("/logins/loginad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "2" ' Authenticate with Google Authenticator
            Case "3" ' Authenticate with SecurID - Manual UserID and Passcode
                System.Web.HttpContext.Current.Response.Redirect("/logins/securidad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "4" ' Authenticate with ScramblePad Responses to AD Questions
                System.Web.HttpContext.Current.Response.Redirect("/logins/scramblead.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "5" ' Authenticate with Google Authenticator
                System.Web.HttpContext.Current.Response.Redirect("/logins/google.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "6" ' Authenticate with SecurID
                System.Web.HttpContext.Current.Response.Redirect("/logins/securid.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "7" ' Authenticate with ScramblePad Responses
                System.Web.HttpContext.Current.Response.Redirect("/logins/scramble.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "8" ' Authenticate with Password Reset Answer
                System.Web.HttpContext.Current.Response.Redirect("/logins/password.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "9" ' Authenticate with Temporary PinCodes - Manual UserID
                System.Web.HttpContext.Current.Response.Redirect("/logins/temppincodead.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "10" ' Authenticate with Temporary PinCodes
                System.Web.HttpContext.Current.Response.Redirect("/logins/temppincode.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "11"
                System.Web.HttpContext.Current.Response.Redirect("/logins/authanvilad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "12"
                System.Web.HttpContext.Current.Response.Redirect("/logins/authanvil.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "13"
                System.Web.HttpContext.Current.Response.Redirect("/logins/duoad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "14"
                System.Web.HttpContext.Current.Response.Redirect("/logins/duo.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "15"
                System.Web.HttpContext.Current.Response.Redirect("/logins/safenetad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "16"
                System.Web.HttpContext.Current.Response.Redirect("/logins/safenet.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "17"
                System.Web.HttpContext.Current.Response.Redirect("/logins/otpad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "18"
                System.Web.HttpContext.Current.Response.Redirect("/logins/otp.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "19"
                System.Web.HttpContext.Current.Response.Redirect("/default.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "20"
                System.Web.HttpContext.Current.Response.Redirect("/logins/radiusad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
            Case "21"
                System.Web.HttpContext.Current.Response.Redirect("/logins/radius.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString, True)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Runs the first stage: it validates and records the user name but checks no password or
    ''' verification code.
    ''' </summary>
    Protected Sub LogonButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogonButton.Click

        Common.QuerySessionStatus(Me.Page.Request.Url.AbsolutePath)

        litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

        ' Must run before the checks below, which all read the resolved Session("UserID").
        UpdateUserIDSessionVariable()


        If Session("ShowDomainsLoginScreens") = True Then
            Dim myCookie As New HttpCookie("PasswordstateLoginDomain")
            ' Stores the picked domain's text without its trailing backslash, so "CORP\" becomes
            ' "CORP". The local item is stored as "Local Login Account", which QueryADDomains
            ' matches to no domain and so maps back to the local item.
            myCookie("ADDomainNetBIOS") = UserID.SearchContext.SelectedItem.Text.Replace("\", "")
            myCookie.Expires = DateTime.Now.AddMonths(1)
            Response.Cookies.Add(myCookie)
        End If


        ' "False" is the value UPNPreCheck returns when a principal name resolves to no single
        ' account.
        If Session("UserID") = "False" Then
            ' UPNPreCheck found no single account for the name, and has already counted the failure
            ' and set the status.
            Timer1.Enabled = True
        ElseIf Passwordstate.User.QueryUserExistsInUsersAccounts(Session("UserID")) = False Then
            ' An unknown user counts as a failed attempt, and the lockout limit is checked right
            ' after the alert.
            Authenticate.SendFailedLoginAttemptAlert(Session("UserID"), "Manual AD and Google Authenticator")
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If
            StatusLabel.Text = "Login failed - please check user name and password"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        ElseIf GoogleVerificationCode.Text = "" Then
            StatusLabel.Text = "Login failed - please enter Verification Code"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        ElseIf CheckGoogleTFSecretKeyExists() = False Then
            System.Web.HttpContext.Current.Response.Redirect("/logins/creategoogletfsecretkey.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString & "&NavFrom=googlead", True)
        Else
            ' Reached only when the user exists, a code was typed and a secret key is stored. The
            ' script registered here runs in the browser after this response, and the password and
            ' code are checked only in LogonButton2_Click.
            Dim StartupScript As String = "clickLogonButton2();"
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", StartupScript, True)
        End If
    End Sub

    ''' <summary>
    ''' Builds the lowercase login name. Picker text "CORP\" and name "JSmith" give "corp\jsmith".
    ''' When the local item is picked, the text contains "local login account", so only the typed
    ''' name is kept. A name containing "@" is replaced by UPNPreCheck's result: either
    ''' "domain\name" or "False".
    ''' </summary>
    Public Sub UpdateUserIDSessionVariable()

        Dim VerifyLoginUserID As String = ""

        If Session("ShowDomainsLoginScreens") = True Then
            VerifyLoginUserID = LCase(UserID.SearchContext.SelectedItem.Text & UserID.Text)
            If VerifyLoginUserID.Contains("local login account") Then
                VerifyLoginUserID = LCase(UserID.Text)
            End If
        Else
            VerifyLoginUserID = LCase(UserID2.Text)
        End If

        If VerifyLoginUserID.Contains("@") Then
            VerifyLoginUserID = UPNPreCheck()
        End If

        ' Overwrites whatever Page_Load pre-filled, so the later key checks use the name typed in
        ' this request.
        Session("UserID") = VerifyLoginUserID

    End Sub

    ''' <summary>
    ''' Timer1 is enabled after each failure message. On the sixth tick the label goes back to
    ''' neutral grey, the timer stops, and the count is reset to 0, so the next failure starts again
    ''' from zero.
    ''' </summary>
    Protected Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Counter = Counter + 1
        If Counter = 6 Then
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = Color.FromArgb(119, 119, 119)
            Timer1.Enabled = False
            Counter = 0
            GoogleVerificationCode.Focus()
        End If
    End Sub

    Protected Sub LogonButton2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogonButton2.Click

        ' A form loaded before the lockout still posts here, so the lockout is checked before any
        ' credentials.
        If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
            System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
        End If

        ' The choice depends only on the picker selection or on the name's format; see
        ' DetermineIfLocalLoginAccount.
        If DetermineIfLocalLoginAccount() Then
            AuthenticateLocalLoginAccount()
        Else
            AuthenticateAD()
        End If

    End Sub

    ''' <summary>
    ''' Resolves the login to "domain\account", reads that domain's directory settings from the
    ''' database, then binds to the directory with the typed password and searches for the account.
    ''' Only after both succeed is the verification code checked. For "corp\jsmith", the domain is
    ''' "corp" and the account is "jsmith".
    ''' </summary>
    Public Sub AuthenticateAD()

        Dim ADDomain As String = ""
        Dim AuthTypeValue As Integer = 1
        Dim Authenticated As Boolean = False
        Dim ADDomainLdap As String = ""
        Dim FQDN As String = ""
        Dim RetVal As Boolean = True

        Dim verifyLogin As String = ""

        Dim scmd As String = ""
        Dim ADErrorMessage As String = ""

        If Session("ShowDomainsLoginScreens") = True Then
            ' The picker text already ends in a backslash, so concatenation gives the
            ' "domain\name" form that the split below expects.
            verifyLogin = LCase(UserID.SearchContext.SelectedItem.Text & UserID.Text)
        Else
            verifyLogin = LCase(UserID2.Text)
        End If

        If verifyLogin.Contains("@") Then
            ' A "False" result means UPNPreCheck has already set the status message, sent the
            ' failure alert and checked the lockout limit, so nothing else is done.
            verifyLogin = UPNPreCheck()
            If verifyLogin = "False" Then
                RetVal = False
            End If
        End If


        If RetVal Then

            Dim ADAuthUserID As String = verifyLogin
            Dim sArray() As String = ADAuthUserID.Split("\"c)
            Dim sAccountName As String = sArray(1)
            ADDomain = sArray(0)

            Dim myConnection As OleDb.OleDbConnection
            Dim myCommand As OleDb.OleDbCommand
            Dim myReader As OleDb.OleDbDataReader

            ' The stored connection string gets an OLE DB provider prefix, because this query goes
            ' through OleDb and not SqlClient.
            myConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            myConnection.Open()

            ' OleDb binds "?" placeholders by position, so the parameter name given below is
            ' ignored. The domain is passed as a value and never concatenated into the SQL.
            scmd = "SELECT * FROM [ADDomains] WHERE (ADDomainNetBIOS = ?) ORDER BY DefaultDomain ASC"
            myCommand = New OleDb.OleDbCommand(scmd, myConnection)
            myCommand.Parameters.AddWithValue("@ADDomainNetBIOS", ADDomain)

            myReader = myCommand.ExecuteReader()
            ' If several rows match, each later row overwrites the earlier values, so the last row
            ' read wins.
            If (myReader.HasRows) Then
                Do While (myReader.Read())
                    ADDomainLdap = myReader("ADDomainLDAP")
                    FQDN = myReader("FQDN")
                    ' A row whose LDAP flag is "False" switches the bind to authentication type 2
                    ' (SSL in the directory services flags) and port 636. Otherwise type 1 (secure
                    ' bind) on the default port is used.
                    If myReader("LDAP").ToString = "False" Then
                        AuthTypeValue = 2
                        FQDN = FQDN & ":636"
                    End If
                Loop
            End If

            myReader.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()

            Dim connString As String = "LDAP://" & FQDN

            ' An empty LDAP value means no domain row was read, so no bind is tried and the "error
            ' querying" message is shown.
            If ADDomainLdap <> "" Then
                ' The full "domain\account" string and the typed password are the bind
                ' credentials, so a wrong password fails when the native object is read inside the
                ' Try.
                Dim entry As New DirectoryServices.DirectoryEntry(connString, ADAuthUserID, Password.Text, AuthTypeValue)
                Try
                    'Bind to the native AdsObject to force authentication.
                    Dim adsObj As Object = entry.NativeObject
                    Dim search As DirectoryServices.DirectorySearcher = New DirectoryServices.DirectorySearcher(entry)
                    ' Escapes filter metacharacters in the account name. Backslash is replaced
                    ' first; otherwise the backslashes added for "*", "(", ")" and NUL would be
                    ' escaped a second time.
                    search.Filter = "(SAMAccountName=" & sAccountName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00") & ")"
                    search.PropertiesToLoad.Add("cn")
                    ' A bind that succeeds but finds no matching account name also counts as a
                    ' failed login.
                    Dim result As DirectoryServices.SearchResult = search.FindOne
                    If result Is Nothing Then
                        Authenticated = False
                    Else
                        Authenticated = True
                    End If
                Catch ex As Exception
                    ' Any bind or search exception, including a bad password, ends here and clears
                    ' the session's authenticated state.
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing
                    Authenticated = False
                    ADErrorMessage = "Login failed - please check AD user name and password"
                End Try

                If Authenticated = True Then
                    ' Must be set before the code check, because
                    ' AuthenticateGoogleVerificationCode loads the key for Session("UserID").
                    System.Web.HttpContext.Current.Session("UserID") = verifyLogin
                    Dim pStatus As String = AuthenticateGoogleVerificationCode()

                    If pStatus = "True" Then
                        Session("Authenticated") = True
                        ' Only a full success (directory bind plus valid code) resets the failure
                        ' count.
                        Session("LoginFailureCount") = 0

                        Authenticate.QueryADAuthenticationDetails(Session("UserID"), False, True)
                        SystemSetting.QuerySystemSettings()
                        Audit.AddAuditing("Login Attempt Succeeded", "Successful 'Manual AD and Google Authenticator' login for UserID '" & Session("UserID") & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
                        Passwordstate.User.UpdateLastLoginDate(Session("UserID"))

                        ' Any incoming query string is passed on to the default page; with none,
                        ' the user goes to the root.
                        If Request.QueryString.ToString = "" Then
                            Response.Redirect("/")
                        Else
                            Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
                        End If
                    Else
                        If pStatus = "Reused" Then
                            ADErrorMessage = "Login failed - You cannot use the same validation code more than once"
                        ElseIf pStatus = "No Secret Key" Then
                            ADErrorMessage = "Login failed - No Secret Key associated with your account."
                        Else
                            ADErrorMessage = "Login failed - Google Verification Code is incorrect."
                        End If

                        ' The alert uses the resolved "domain\account", so a UPN login is reported
                        ' under its directory name.
                        Authenticate.SendFailedLoginAttemptAlert(ADAuthUserID, "Manual AD and Google Authenticator")

                        StatusLabel.Text = System.Web.HttpUtility.HtmlEncode(ADErrorMessage)

                        ' Checked after the alert so that the failure just reported can trigger
                        ' the lockout.
                        If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                            System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                        End If

                        Session("Authenticated") = ""
                        Session("HomePage_Records") = Nothing
                    End If
                Else
                    ' Directory failure: the session is de-authenticated before the alert and the
                    ' lockout check.
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing


                    Authenticate.SendFailedLoginAttemptAlert(ADAuthUserID, "Manual AD and Google Authenticator")

                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    StatusLabel.ForeColor = Color.Red

                    StatusLabel.Text = System.Web.HttpUtility.HtmlEncode(ADErrorMessage)
                End If
            Else
                ' Reached when no domain row supplied LDAP settings.
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                Authenticated = False
                ADErrorMessage = "Login failed - error querying Active Directory"

                StatusLabel.Text = System.Web.HttpUtility.HtmlEncode(ADErrorMessage)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Loads the user's keys into session, then validates the typed code against the stored secret.
    ''' It returns "No Secret Key" when the secret is missing or DBNull; otherwise it returns the
    ''' validator's result. Callers treat "True" as success and "Reused" as a repeated code, and any
    ''' other value as a wrong code.
    ''' </summary>
    Public Function AuthenticateGoogleVerificationCode() As String
        Dim GoogleAuth As New TwoFactor.GoogleTOTP
        Dim IsValidPin As String = ""

        Authenticate.QueryUsersPasswordsKeys(HttpContext.Current.Session("UserID"))

        If Session("GoogleTFSecretKey") Is Nothing OrElse IsDBNull(Session("GoogleTFSecretKey")) Then
            IsValidPin = "No Secret Key"
        Else
            IsValidPin = GoogleAuth.IsValid(GoogleVerificationCode.Text, Session("GoogleTFSecretKey"))
        End If

        ' The secret is removed whatever the result, so it stays in session only for this call.
        Session.Remove("GoogleTFSecretKey")

        ' Remove any other session variables against this acccount for security reasons
        Session.Remove("SeparatePassword")
        ' Cleared together with the secret, because QueryUsersPasswordsKeys may fill these as
        ' well.
        Session.Remove("ScramblePadPin")
        Session.Remove("MobileAccessPin")
        Session.Remove("APIKey")
        Session.Remove("RemoteSessionAPIKey")
        Session.Remove("OTPSecretKey")

        GoogleAuth = Nothing

        Return IsValidPin

    End Function

    ''' <summary>
    ''' Uses the same load-then-clear steps as AuthenticateGoogleVerificationCode but only reports
    ''' whether a secret is stored. Null and DBNull both count as absent.
    ''' </summary>
    Public Function CheckGoogleTFSecretKeyExists() As Boolean
        Dim RetVal As Boolean = False

        ' Reads keys for the current Session("UserID"), so callers must set that value first.
        Authenticate.QueryUsersPasswordsKeys(HttpContext.Current.Session("UserID"))

        If Session("GoogleTFSecretKey") Is Nothing OrElse IsDBNull(Session("GoogleTFSecretKey")) Then
            RetVal = False
        Else
            RetVal = True
        End If

        ' Removed even when present, so this check leaves no key material in session.
        Session.Remove("GoogleTFSecretKey")

        ' Remove any other session variables against this acccount for security reasons
        Session.Remove("SeparatePassword")
        Session.Remove("ScramblePadPin")
        Session.Remove("MobileAccessPin")
        Session.Remove("APIKey")
        Session.Remove("RemoteSessionAPIKey")
        Session.Remove("OTPSecretKey")

        Return RetVal

    End Function

    ''' <summary>
    ''' With the picker shown, the account is local only when the local item is picked. Without it,
    ''' a name with neither "\" nor "@" is local: "jsmith" is local, while "corp\jsmith" and
    ''' "jsmith@domain" go to the directory path.
    ''' </summary>
    Public Function DetermineIfLocalLoginAccount() As Boolean
        Dim RetVal As Boolean = False

        If Session("ShowDomainsLoginScreens") = True Then
            If LCase(UserID.SearchContext.SelectedItem.Text).Contains("local login account") Then
                RetVal = True
            Else
                RetVal = False
            End If
        Else
            If (UserID2.Text.Contains("\")) Or (UserID2.Text.Contains("@")) Then
                RetVal = False
            Else
                RetVal = True
            End If
        End If


        Return RetVal
    End Function

    ''' <summary>
    ''' Checks the password against the local account store and then the verification code. The
    ''' domain picker is ignored and only the typed name is used.
    ''' </summary>
    Public Sub AuthenticateLocalLoginAccount()

        Dim verifyLogin As String = ""
        Dim AuthErrorMessage As String = ""

        If Session("ShowDomainsLoginScreens") = True Then
            ' The picker text is not prefixed here, because the local item's text is not part of a
            ' local user name.
            verifyLogin = LCase(UserID.Text)
        Else
            verifyLogin = LCase(UserID2.Text)
        End If


        If Password.Text <> "" Then
            ' An empty password never reaches AuthenticateUser; it fails in the outer Else with
            ' its own message and alert type.
            If Authenticate.AuthenticateUser(verifyLogin, Password.Text, True) Then

                ' Set before the code check for the same reason as in AuthenticateAD: the key
                ' lookup reads Session("UserID").
                System.Web.HttpContext.Current.Session("UserID") = verifyLogin

                Dim pStatus As String = AuthenticateGoogleVerificationCode()

                If pStatus = "True" Then
                    Session("Authenticated") = True
                    Session("LoginFailureCount") = 0

                    Authenticate.QueryADAuthenticationDetails(Session("UserID"), True, True)
                    SystemSetting.QuerySystemSettings()
                    Audit.AddAuditing("Login Attempt Succeeded", "Successful 'Google Authenticator' login for UserID '" & verifyLogin & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
                    Passwordstate.User.UpdateLastLoginDate(Session("UserID"))

                    ' The default of 90 treats the password as current unless a reset date
                    ' applies. DateDiff("d", today, reset date) counts days from today to that
                    ' date: a date two days ago gives -2, and today gives 0. Either forces the
                    ' reset page below.
                    Dim FormsPasswordAge As Integer = 90
                    If Session("DisableFormsPasswordResets") = "False" AndAlso Session("FormsPassReset") <> "" Then
                        FormsPasswordAge = DateDiff("d", Date.Now.Date, Session("FormsPassReset"))
                    End If

                    If Session("ResetPasswordFirstLogon") = True Or FormsPasswordAge <= 0 Then
                        ' The relative reset page receives only HandshakeRequestID, not the whole
                        ' query string.
                        Response.Redirect("resetpassword.aspx?HandshakeRequestID=" & System.Web.HttpContext.Current.Request.QueryString("HandshakeRequestID"))
                    ElseIf Request.QueryString.ToString = "" Then
                        Response.Redirect("/")
                    Else
                        Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
                    End If

                Else
                    If pStatus = "Reused" Then
                        AuthErrorMessage = "Login failed - You cannot use the same validation code more than once"
                    ElseIf pStatus = "No Secret Key" Then
                        AuthErrorMessage = "Login failed - No Secret Key associated with your account."
                    Else
                        AuthErrorMessage = "Login failed - Google Verification Code is incorrect"
                    End If

                    ' The code failed after a correct password, so the alert and the lockout check
                    ' still apply.
                    Authenticate.SendFailedLoginAttemptAlert(verifyLogin, "Manual AD and Google Authenticator")
                    StatusLabel.Text = System.Web.HttpUtility.HtmlEncode(AuthErrorMessage)

                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing

                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If
                End If

            Else
                ' Wrong local password: the alert is sent and then the failure limit is checked.
                Session("Authenticated") = ""
                Authenticate.SendFailedLoginAttemptAlert(verifyLogin, "Manual AD and Google Authenticator")
                AuthErrorMessage = "Login failed - please check user name and password"
                StatusLabel.Text = System.Web.HttpUtility.HtmlEncode(AuthErrorMessage)

                If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                    System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                End If
            End If

        Else
            ' An empty password is reported under the alert type "Local Account", not the combined
            ' one used above.
            Session("Authenticated") = ""
            Authenticate.SendFailedLoginAttemptAlert(verifyLogin, "Local Account")
            StatusLabel.Text = "Status: Incorrect UserName or Password"
            StatusLabel.ForeColor = Color.Red

            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Resolves a user principal name to "domain\name" through a database lookup on the typed text
    ''' only; the picker is not used in the lookup. A result containing "\" is returned as is.
    ''' Otherwise "False" is returned: "0" from the lookup means not found, and any other value
    ''' means duplicates. On failure this function itself sets the status, clears the session, sends
    ''' the alert and checks the lockout, so callers only test for "False".
    ''' </summary>
    Public Function UPNPreCheck() As String

        Dim RetVal As String = "True"
        Dim ADAuthUserID As String = ""
        Dim UserPrincipalName As String = ""

        ' Detect if UserPrincipalName has been passed
        If Session("ShowDomainsLoginScreens") = True Then
            ' Used only as the name in the failure alert, so with the picker it includes the
            ' picked domain text.
            ADAuthUserID = LCase(UserID.SearchContext.SelectedItem.Text & UserID.Text)
            UserPrincipalName = LCase(UserID.Text)
        Else
            ADAuthUserID = LCase(UserID2.Text)
            UserPrincipalName = LCase(UserID2.Text)
        End If

        Dim UPN As String = Passwordstate.User.GetUserByUserPrincipalName(UserPrincipalName)

        ' A backslash is taken as the sign of a single resolved "domain\name" account.
        If UPN.Contains("\") Then
            ADAuthUserID = UPN
            RetVal = ADAuthUserID
        Else
            RetVal = "False"
            If UPN = "0" Then
                StatusLabel.Text = "Status: UserPrincipalName was not found in the database. Please try again."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: Duplicate UserPrincipalNames found. Please contact Administrator."
                StatusLabel.ForeColor = Color.Red
            End If

            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            ' The alert names the account as typed, because no directory name could be resolved.
            Authenticate.SendFailedLoginAttemptAlert(ADAuthUserID, "Active Directory")

            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If
        End If


        ' Either a resolved "domain\name" or the literal "False"; the initial "True" is always
        ' overwritten.
        Return RetVal

    End Function


End Class
