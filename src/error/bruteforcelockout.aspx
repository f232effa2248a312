<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Account locked</title></head>
<body><p>Too many failed login attempts. Your session is locked out.</p></body>
</html>
