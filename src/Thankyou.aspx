<%@ Page AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Thank you</title></head>
<body>
<p>Thank you for your inquiry. We will be in touch soon.</p>
<p><a href="Default.aspx">Back to the form</a></p>
</body>
</html>
