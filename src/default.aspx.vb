''' <summary>
''' The start: a session that has not signed in gets what the sign-in page reads and goes there with
''' the query string; a signed-in session is shown its account.
''' </summary>
Partial Public Class _default
    Inherits System.Web.UI.Page

    Protected WithEvents AccountLabel As Global.System.Web.UI.WebControls.Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If CStr(Session("Authenticated")) = "True" Then
            AccountLabel.Text = System.Web.HttpUtility.HtmlEncode("Signed in as " & Session("UserID"))
        Else
            Session("BuildNo") = GetType(Passwordstate.Common).Assembly.GetName().Version.ToString()
            Session("UserID") = Request.ServerVariables("LOGON_USER")
            Passwordstate.SystemSetting.QuerySystemSettings()
            Response.Redirect("/logins/googlead.aspx?" & Request.QueryString.ToString())
        End If
    End Sub

End Class
