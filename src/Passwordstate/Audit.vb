Namespace Passwordstate

    Public Class Audit

        Public Shared Sub AddAuditing(ByVal ActivityType As String, ByVal Description As String, ByVal PasswordListID As Integer, ByVal PasswordID As Integer)
            ' The four values fill the "?" marks in order, and AuditDate comes from the database's
            ' NOW(). Passing Nothing as ReadRow works only because an INSERT returns no rows for
            ' RunQuery to hand on.
            Common.RunQuery("INSERT INTO [Auditing] (ActivityType, Description, PasswordListID, PasswordID, AuditDate) VALUES (?, ?, ?, ?, NOW())", Nothing, ActivityType, Description, PasswordListID, PasswordID)
        End Sub

    End Class

End Namespace
