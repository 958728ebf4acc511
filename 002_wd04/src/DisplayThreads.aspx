<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DisplayThreads.aspx.vb" Inherits="wd04.DisplayThreads" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:HyperLink id="hlnkFaqs" runat="server" NavigateUrl="DisplayFaqs.aspx">Access FAQ</asp:HyperLink> &gt;
<asp:HyperLink id="hlnkThreads" runat="server" /> &gt;
<asp:Label id="lblCurrentLink" runat="server">メッセージ</asp:Label></p>
<h2><%= Server.HtmlEncode(mstrThreadName) %></h2>
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn HeaderText="投稿者">
<ItemTemplate><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "ScreenName")) %><br>
登録: <%# DataBinder.Eval(Container.DataItem, "DateCreated") %><br>
投稿数: <%# DataBinder.Eval(Container.DataItem, "TotalPosts") %></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="メッセージ">
<ItemTemplate><b><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "Subject")) %></b> (<%# DataBinder.Eval(Container.DataItem, "ThreadDate") %>)<br>
<%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "Body")) %><br>
<a href='<%# String.Format("AddReply.aspx?FaqID={0}&PostID={1}&ThreadID={2}", mintFaqID, mintPostID, DataBinder.Eval(Container.DataItem, "ThreadID")) %>'>返信</a></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
