<%@ Page Language="vb" AutoEventWireup="false" Codebehind="movie_property.aspx.vb" Inherits="movie_sample.movie_property" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<title>映画</title>
<script type="text/javascript">
// Enter moves to the next field instead of submitting the form.
function keyDown(id) {
    if (event.keyCode != 13) return true;
    var fields = document.forms[0].elements, i = 0;
    while (fields[i].id != id) i++;
    for (i++; i < fields.length; i++) {
        if (fields[i].type != "hidden" && !fields[i].disabled) { fields[i].focus(); break; }
    }
    return false;
}
function openDirectorList() {
    window.open("director_list.aspx?director_id=" + encodeURIComponent(document.getElementById("txt_director_id").value),
        "director_list", "width=500,height=500");
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
  <table>
    <tr><td>映画ID</td><td><asp:TextBox id="txt_movie_id" runat="server" /><asp:Label id="lbl_movie_id" runat="server" />
      <asp:CustomValidator id="cv_movie_id" runat="server" ErrorMessage="この映画IDはすでに存在します" /></td></tr>
    <tr><td>タイトル</td><td><asp:TextBox id="txt_movie_title" runat="server" /></td></tr>
    <tr><td>監督ID</td><td><asp:TextBox id="txt_director_id" runat="server" AutoPostBack="True" />
      <input type="button" value="監督一覧" onclick="openDirectorList()" />
      <asp:Label id="lbl_director_name" runat="server" />
      <asp:CustomValidator id="cv_director_id" runat="server" ErrorMessage="この監督は存在しません" /></td></tr>
    <tr><td>公開年</td><td><asp:TextBox id="txt_year" runat="server" />
      <asp:CompareValidator id="cv_year" runat="server" ControlToValidate="txt_year" Operator="DataTypeCheck" Type="Integer" ErrorMessage="数字で入力してください" /></td></tr>
    <tr><td>動員数</td><td><asp:TextBox id="txt_number" runat="server" />
      <asp:CompareValidator id="cv_number" runat="server" ControlToValidate="txt_number" Operator="DataTypeCheck" Type="Integer" ErrorMessage="数字で入力してください" /></td></tr>
  </table>
  <asp:Button id="btn_update" runat="server" Text="更新" />
  <asp:Button id="btn_delete" runat="server" Text="削除" CausesValidation="False" />
  <asp:Button id="btn_cancel" runat="server" Text="キャンセル" CausesValidation="False" />
</form>
</body>
</html>
