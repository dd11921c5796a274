<%@ Page Language="VB" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <title>Maintenance</title>
</head>
<body>
    <p>The system is in maintenance mode. Please try again later.</p>
</body>
</html>
