<%@ Page Language="vb" AutoEventWireup="false" Codebehind="movie_list.aspx.vb" Inherits="movie_sample.movie_list" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<title>映画リスト</title>
</head>
<body>
<form id="Form1" method="post" runat="server">
  公開年 <asp:TextBox id="txt_year_from" runat="server" Columns="4" /> ～ <asp:TextBox id="txt_year_to" runat="server" Columns="4" />
  <asp:Button id="btn_find" runat="server" Text="検索" />
  <asp:Button id="btn_new" runat="server" Text="新規" CausesValidation="False" />
  <asp:Button id="btn_close" runat="server" Text="閉じる" CausesValidation="False" />
  <asp:CompareValidator id="cv_year_from" runat="server" ControlToValidate="txt_year_from" Operator="DataTypeCheck" Type="Integer" ErrorMessage="公開年は数字で入力してください" Display="Dynamic" />
  <asp:CompareValidator id="cv_year_to" runat="server" ControlToValidate="txt_year_to" Operator="DataTypeCheck" Type="Integer" ErrorMessage="公開年は数字で入力してください" Display="Dynamic" />
  <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True">
    <Columns>
      <asp:HyperLinkColumn HeaderText="映画ID" DataTextField="映画ID" DataNavigateUrlField="映画ID" DataNavigateUrlFormatString="movie_property.aspx?movie_id={0}" SortExpression="映画ID" />
      <asp:BoundColumn HeaderText="タイトル" DataField="タイトル" SortExpression="タイトル" />
      <asp:BoundColumn HeaderText="公開年" DataField="公開年" SortExpression="公開年" />
      <asp:BoundColumn HeaderText="動員数" DataField="動員数" SortExpression="動員数" />
      <asp:BoundColumn HeaderText="監督" DataField="名前" SortExpression="名前" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
