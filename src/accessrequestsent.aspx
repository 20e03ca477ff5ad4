<%@ Page %>
<!DOCTYPE html>
<html>
<head><title>Access Request Sent</title></head>
<body>
    <p>Your access request has been sent.</p>
    <a href="javascript:window.close();">Close</a>
</body>
</html>
