<%@ Page Language="C#" AutoEventWireup="false" Inherits="logins_googlead" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title></title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
            <script type="text/javascript">
                function clickLogonButton2() {
                    __doPostBack('<%= LogonButton2.UniqueID %>', '');
                }
            </script>
        </telerik:RadCodeBlock>
        <h1><asp:Label ID="DialogTitleLabel" runat="server" /></h1>
        <img id="Logo" runat="server" alt="" />
        <div id="ShowDomains" runat="server">
            <label>User Name</label>
            <telerik:RadSearchBox ID="UserID" runat="server" />
        </div>
        <div id="HideDomains" runat="server">
            <label for="UserID2">User Name</label>
            <asp:TextBox ID="UserID2" runat="server" />
        </div>
        <label for="Password">Password</label>
        <asp:TextBox ID="Password" runat="server" TextMode="Password" />
        <label for="GoogleVerificationCode">Verification Code</label>
        <asp:TextBox ID="GoogleVerificationCode" runat="server" autocomplete="off" />
        <asp:LinkButton ID="LogonButton" runat="server" Text="Login" />
        <asp:LinkButton ID="LogonButton2" runat="server" style="display:none" />
        <%-- Only the status is rendered again, so the typed password stays for the second postback. --%>
        <asp:UpdatePanel runat="server">
            <ContentTemplate>
                <asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="false" />
                <p><asp:Label ID="StatusLabel" runat="server" Text="Status: Awaiting Login" /></p>
            </ContentTemplate>
            <Triggers>
                <asp:AsyncPostBackTrigger ControlID="LogonButton" />
                <asp:AsyncPostBackTrigger ControlID="LogonButton2" />
            </Triggers>
        </asp:UpdatePanel>
    </form>
</body>
</html>
