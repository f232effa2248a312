<%@ Page Language="C#" AutoEventWireup="false" Inherits="_default" %>
<!DOCTYPE html>
<html>
<head><title>Signed in</title></head>
<body><asp:Label ID="AccountLabel" runat="server" /></body>
</html>
