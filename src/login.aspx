<%@ Page AutoEventWireup="false" Inherits="login" %>
<%-- Stand-in for the larger system's sign-in page: it signs in and returns to inspection.aspx. --%>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>ログイン</title></head>
<body>
    <form id="frmLogin" runat="server">
        <p>ログイン（サインインの代わりのページ）</p>
        <input type="submit" name="btnLogin" value="ログイン" />
    </form>
</body>
</html>
