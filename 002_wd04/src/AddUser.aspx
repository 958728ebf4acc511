<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AddUser.aspx.vb" Inherits="wd04.AddUser" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:HyperLink id="hlnkForums" runat="server" NavigateUrl="DisplayFaqs.aspx">Access FAQ</asp:HyperLink> &gt;
<asp:Label id="lblCurrentLink" runat="server">ユーザー登録</asp:Label></p>
<p><asp:Label id="Label1" runat="server">ユーザー情報を入力してください。</asp:Label></p>
<table>
<tr><td>ハンドル名</td><td><asp:TextBox id="txtHandleName" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtHandleName" ErrorMessage="入力してください" /></td></tr>
<tr><td>メールアドレス</td><td><asp:TextBox id="txtEmail" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtEmail" ErrorMessage="入力してください" />
<asp:RegularExpressionValidator id="RegularExpressionValidator1" runat="server" ControlToValidate="txtEmail" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="メールアドレスの形式が不正です" /></td></tr>
<tr><td>ユーザー名</td><td><asp:TextBox id="txtUserName" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtUserName" ErrorMessage="入力してください" /></td></tr>
<tr><td>パスワード</td><td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator id="RequiredFieldValidator4" runat="server" ControlToValidate="txtPassword" ErrorMessage="入力してください" /></td></tr>
</table>
<p><asp:Button id="btnRegister" runat="server" Text="登録" />
<asp:Button id="btnCancel" runat="server" Text="キャンセル" CausesValidation="False" /></p>
<p><asp:Label id="lblMessage" runat="server" /></p>
</form>
</body>
</html>
