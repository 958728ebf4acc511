<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DisplayPosts.aspx.vb" Inherits="wd04.DisplayPosts" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:HyperLink id="hlnkFaqs" runat="server" NavigateUrl="DisplayFaqs.aspx">Access FAQ</asp:HyperLink> &gt;
<asp:Label id="lblCurrentLink" runat="server" /></p>
<p><asp:HyperLink id="hlnkNewThread" runat="server">新規スレッド</asp:HyperLink></p>
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn HeaderText="件名">
<ItemTemplate><a href='<%# GetUrl(DataBinder.Eval(Container.DataItem, "PostID")) %>'><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "Subject")) %></a></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="投稿者">
<ItemTemplate><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "ScreenName")) %></ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn HeaderText="返信" DataField="TotalReplies" />
<asp:BoundColumn HeaderText="閲覧" DataField="TotalViews" />
<asp:TemplateColumn HeaderText="最新の返信">
<ItemTemplate><%# Server.HtmlEncode(GetLastThread(DataBinder.Eval(Container.DataItem, "LastThreadID"))) %></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
