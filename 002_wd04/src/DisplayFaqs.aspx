<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DisplayFaqs.aspx.vb" Inherits="wd04.DisplayFaqs" %>
<html>
<head><title>Access FAQ</title></head>
<body>
<form id="Form1" method="post" runat="server">
<h1><asp:Label id="lblForums" runat="server">Access FAQ</asp:Label></h1>
<p><asp:Label id="lblFaqs" runat="server">カテゴリ一覧</asp:Label></p>
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:HyperLinkColumn HeaderText="カテゴリ" DataTextField="Name" DataNavigateUrlField="FaqID" DataNavigateUrlFormatString="DisplayPosts.aspx?faqid={0}" />
<asp:BoundColumn HeaderText="スレッド" DataField="TotalPosts" />
<asp:BoundColumn HeaderText="返信" DataField="TotalThreads" />
<asp:TemplateColumn HeaderText="最新の投稿">
<ItemTemplate><%# Server.HtmlEncode(GetLastPost(DataBinder.Eval(Container.DataItem, "LastPostID"))) %></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
