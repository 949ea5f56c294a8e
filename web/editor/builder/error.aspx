<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body><p>Your session has ended or you are not signed in. Please sign in again.</p></body>
</html>
