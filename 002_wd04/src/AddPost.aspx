<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AddPost.aspx.vb" Inherits="wd04.AddPost" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:HyperLink id="hlnkFaqs" runat="server" NavigateUrl="DisplayFaqs.aspx">Access FAQ</asp:HyperLink> &gt;
<asp:HyperLink id="hlnkThreads" runat="server" /> &gt;
<asp:Label id="lblCurrentLink" runat="server">新規スレッド</asp:Label></p>
<p><asp:Label id="lblPostNewMessage" runat="server">新しいスレッドを投稿します。</asp:Label></p>
<table>
<tr><td>メールアドレス</td><td><asp:TextBox id="txtEmail" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtEmail" ErrorMessage="入力してください" />
<asp:RegularExpressionValidator id="RegularExpressionValidator1" runat="server" ControlToValidate="txtEmail" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="メールアドレスの形式が不正です" /></td></tr>
<tr><td>パスワード</td><td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtPassword" ErrorMessage="入力してください" /></td></tr>
<tr><td>件名</td><td><asp:TextBox id="txtSubject" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtSubject" ErrorMessage="入力してください" /></td></tr>
<tr><td>メッセージ</td><td><FTB:FreeTextBox id="ftbMessage" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator4" runat="server" ControlToValidate="ftbMessage" ErrorMessage="入力してください" /></td></tr>
</table>
<p><asp:Button id="btnPost" runat="server" Text="投稿" />
<asp:Button id="btnCancel" runat="server" Text="キャンセル" CausesValidation="False" />
<asp:Button id="btnRegister" runat="server" Text="ユーザー登録" CausesValidation="False" /></p>
<p><asp:Label id="lblMessage" runat="server" /></p>
</form>
</body>
</html>
