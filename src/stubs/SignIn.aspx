<%@ Page AutoEventWireup="false" Inherits="Stubs_SignIn" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Sign in (stand-in)</title></head>
<body>
    <!-- Stand-in for the sign-in system: signs a staff in by id -->
    <form method="get" action="SignIn.aspx">
        Staff ID <input type="text" name="StaffID" />
        <select name="LangID"><option value="1">English</option><option value="2">ไทย</option></select>
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
