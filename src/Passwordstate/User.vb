Namespace Passwordstate

    Public Class User

        Public Shared Function QueryUserExistsInUsersAccounts(ByVal UserID As String) As Boolean
            Dim UserExists As Boolean = False
            Common.RunQuery("SELECT UserID FROM [UserAccounts] WHERE (UserID = ?)", Sub(r) UserExists = True, UserID)
            Return UserExists
        End Function

        Public Shared Sub UpdateLastLoginDate(ByVal UserID As String)
            Common.RunQuery("UPDATE [UserAccounts] SET LastLoginDate = NOW() WHERE (UserID = ?)", Nothing, UserID)
        End Sub

        ''' <summary>
        ''' The "domain\name" of the one account with this UserPrincipalName, "0" when no account has
        ''' it, and the number of accounts when several have it.
        ''' </summary>
        Public Shared Function GetUserByUserPrincipalName(ByVal UserPrincipalName As String) As String
            Dim Accounts As New List(Of String)
            Common.RunQuery("SELECT UserID FROM [UserAccounts] WHERE (UserPrincipalName = ?)", Sub(r) Accounts.Add(r("UserID")), UserPrincipalName)
            Return If(Accounts.Count = 1, Accounts(0), Accounts.Count.ToString())
        End Function

    End Class

End Namespace
