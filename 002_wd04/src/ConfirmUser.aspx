<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ConfirmUser.aspx.vb" Inherits="wd04.ConfirmUser" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:HyperLink id="hlnkFaqs" runat="server" NavigateUrl="DisplayFaqs.aspx">Access FAQ</asp:HyperLink> &gt;
<asp:Label id="lblCurrentLink" runat="server">ユーザー登録の確認</asp:Label></p>
<p><asp:Label id="lblMessage" runat="server" /></p>
</form>
</body>
</html>
