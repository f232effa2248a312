Namespace Passwordstate

    Public Class Authenticate

        ''' <summary>
        ''' Puts the account's Google key and its other secrets into the session (Nothing or DBNull
        ''' where it has none); the caller removes them again.
        ''' </summary>
        Public Shared Sub QueryUsersPasswordsKeys(ByVal UserID As String)
            Common.RunQuery("SELECT * FROM [UserAccounts] WHERE (UserID = ?)",
                Sub(r)
                    For Each Secret As String In {"GoogleTFSecretKey", "SeparatePassword", "ScramblePadPin", "MobileAccessPin", "APIKey", "RemoteSessionAPIKey", "OTPSecretKey"}
                        HttpContext.Current.Session(Secret) = r(Secret)
                    Next
                End Sub, UserID)
        End Sub

        ''' <summary>True when the password matches the salted PBKDF2 hash stored for the local account.</summary>
        Public Shared Function AuthenticateUser(ByVal UserID As String, ByVal Password As String, ByVal LocalAccount As Boolean) As Boolean
            Dim PasswordMatches As Boolean = False
            Common.RunQuery("SELECT PasswordSalt, PasswordHash FROM [UserAccounts] WHERE (UserID = ?) AND (PasswordHash IS NOT NULL)",
                Sub(r)
                    Using Hash As New Security.Cryptography.Rfc2898DeriveBytes(Password, Convert.FromBase64String(r("PasswordSalt")), 10000)
                        PasswordMatches = (Convert.ToBase64String(Hash.GetBytes(32)) = r("PasswordHash"))
                    End Using
                End Sub, UserID)
            Return PasswordMatches
        End Function

        ''' <summary>Loads what the sign-in pages read about the account after it signed in.</summary>
        Public Shared Sub QueryADAuthenticationDetails(ByVal UserID As String, ByVal LocalAccount As Boolean, ByVal UpdateSession As Boolean)
            Common.RunQuery("SELECT FormsPassReset, ResetPasswordFirstLogon FROM [UserAccounts] WHERE (UserID = ?)",
                Sub(r)
                    HttpContext.Current.Session("FormsPassReset") = r("FormsPassReset").ToString()
                    HttpContext.Current.Session("ResetPasswordFirstLogon") = r("ResetPasswordFirstLogon")
                End Sub, UserID)
        End Sub

        ''' <summary>
        ''' Counts the failure in the session, which the pages compare with BruteForceAttempts, and
        ''' records it in the audit trail.
        ''' </summary>
        Public Shared Sub SendFailedLoginAttemptAlert(ByVal UserID As String, ByVal AuthenticationMethod As String)
            HttpContext.Current.Session("LoginFailureCount") = HttpContext.Current.Session("LoginFailureCount") + 1
            Audit.AddAuditing("Failed Login Attempt", "Failed '" & AuthenticationMethod & "' login attempt for UserID '" & UserID & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
        End Sub

    End Class

End Namespace
