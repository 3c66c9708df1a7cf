<%@ Page AutoEventWireup="false" Inherits="aspnetFormEmail.About" %>
<!DOCTYPE html>
<html>
<head><title>About</title></head>
<body>
<p>This site takes inquiries for merchant services and mails each one to us, with a copy to you on request.</p>
<p><a href="Default.aspx">Back to the form</a></p>
</body>
</html>
