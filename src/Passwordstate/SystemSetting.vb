Namespace Passwordstate

    Public Class SystemSetting

        ''' <summary>
        ''' While the settings put the site in maintenance mode, the user gets a plain notice instead
        ''' of the page.
        ''' </summary>
        Public Shared Sub CheckMaintenanceModeStatus(ByVal AdminPage As Boolean)
            Dim MaintenanceMode As Boolean = False
            Common.RunQuery("SELECT MaintenanceMode FROM [SystemSettings]", Sub(r) MaintenanceMode = r("MaintenanceMode"))

            If MaintenanceMode Then
                HttpContext.Current.Response.Write("This site is down for maintenance. Please try again later.")
                HttpContext.Current.Response.End()
            End If
        End Sub

        ''' <summary>Loads the system settings into the session under the names the pages read.</summary>
        Public Shared Sub QuerySystemSettings()
            Common.RunQuery("SELECT * FROM [SystemSettings]",
                Sub(r)
                    For Each Setting As String In {"AuthenticateUsingOption", "BruteForceAttempts", "ShowDomainsLoginScreens", "AutoPopManualUserID", "PageTitle", "DialogTitle", "DialogLogoFileName", "DisableFormsPasswordResets"}
                        HttpContext.Current.Session(Setting) = r(Setting)
                    Next
                End Sub)
        End Sub

    End Class

End Namespace
