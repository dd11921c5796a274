<%@ Page Language="VB" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <title>Account Locked Out</title>
</head>
<body>
    <p>Your account has been locked out after too many failed login attempts.</p>
</body>
</html>
