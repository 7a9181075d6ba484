<%@ Page Language="vb" AutoEventWireup="false" Codebehind="index.aspx.vb" Inherits="beginAspnet.index" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>スケジュール管理</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Calendar id="objCal" runat="server" Width="100%" DayStyle-VerticalAlign="Top" DayStyle-Height="80px" />
<p><asp:Button id="btnDl" runat="server" /> <asp:Button id="btnOut" runat="server" Text="ログアウト" /></p>
</form>
<script type="text/javascript"><asp:Literal id="objLtr" runat="server" EnableViewState="false" /></script>
</body>
</html>
