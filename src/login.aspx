<%@ Page Language="vb" AutoEventWireup="false" Codebehind="login.aspx.vb" Inherits="beginAspnet.login" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>ログイン - スケジュール管理</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p>ユーザーID <asp:TextBox id="txtUid" runat="server" /></p>
<p>パスワード <asp:TextBox id="txtPwd" runat="server" TextMode="Password" /></p>
<p><asp:Button id="btnLogin" runat="server" Text="ログイン" /></p>
<p><asp:Label id="lblMsg" runat="server" ForeColor="Red" /></p>
</form>
</body>
</html>
