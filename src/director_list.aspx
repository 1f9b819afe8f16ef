<%@ Page Language="vb" AutoEventWireup="false" Codebehind="director_list.aspx.vb" Inherits="movie_sample.director_list" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<title>監督一覧</title>
<script type="text/javascript">
// Hands the chosen director back to the movie form that opened this window, then closes it.
function SetDirector(id, name) {
    var form = window.opener.document;
    form.getElementById("txt_director_id").value = id;
    form.getElementById("lbl_director_name").innerText = name;
    window.close();
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
  名前 <asp:TextBox id="txt_director_name" runat="server" />
  <asp:Button id="btn_find" runat="server" Text="検索" />
  <asp:Button id="btn_close" runat="server" Text="閉じる" />
  <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True">
    <Columns>
      <asp:TemplateColumn HeaderText="監督ID" SortExpression="監督ID">
        <ItemTemplate><asp:LinkButton id="lnk_director_id" runat="server" CommandName="Set" Text='<%# DataBinder.Eval(Container.DataItem, "監督ID") %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="名前" SortExpression="名前">
        <ItemTemplate><asp:Label id="lbl_director_name" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "名前") %>' /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
</form>
<%= script %>
</body>
</html>
