<%@ Page Language="vb" %>
<%--
  Stand-in for the enterprise portal's sign-in, which is not part of this application.
  The portal fills the session with the signed-in user's defaults before any page here is opened;
  this page takes them from a form and puts them into the same session keys, then links to the pages.
--%>
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPostBack Then TBYear.Text = CStr(Date.Today.Year - 1911)
    End Sub

    Sub BtnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Trim(TBUserName.Text) = "" OrElse Val(TBYear.Text) = 0 Then
            LblMsg.Text = "請輸入姓名與年度。"
            Return
        End If
        Session("Default_Year") = CInt(Val(TBYear.Text))
        Session("Default_Month") = Date.Today.Month
        Session("Default_UnitNo") = TBUnitNo.Text
        Session("Default_UserNo") = TBUserNo.Text
        Session("Default_UserName") = TBUserName.Text
        Session("Default_UnitName") = TBUnitName.Text
        Session("Default_RankNo") = ""
        Session("default_TeamNo") = TBTeamNo.Text
        Session("default_TeamName") = TBTeamName.Text
        Session("Login_UnitName") = TBUnitName.Text
        Session("Login_UserName") = TBUserName.Text
        Session("Login_UnitNo") = TBUnitNo.Text
        Session("Login_UserNo") = TBUserNo.Text
        LblMsg.Text = "已登入：" & Server.HtmlEncode(TBUserName.Text)
        PnlLinks.Visible = True
    End Sub
</script>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>登入 (stand-in)</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr><td>使用者帳號</td><td><asp:TextBox ID="TBUserNo" runat="server" /></td></tr>
            <tr><td>姓名</td><td><asp:TextBox ID="TBUserName" runat="server" /></td></tr>
            <tr><td>單位代號</td><td><asp:TextBox ID="TBUnitNo" runat="server" /></td></tr>
            <tr><td>單位名稱</td><td><asp:TextBox ID="TBUnitName" runat="server" /></td></tr>
            <tr><td>小組代號</td><td><asp:TextBox ID="TBTeamNo" runat="server" /></td></tr>
            <tr><td>小組名稱</td><td><asp:TextBox ID="TBTeamName" runat="server" /></td></tr>
            <tr><td>年度 (民國)</td><td><asp:TextBox ID="TBYear" runat="server" /></td></tr>
        </table>
        <asp:Button ID="BtnSignIn" runat="server" Text="登入" OnClick="BtnSignIn_Click" />
        <asp:Label ID="LblMsg" runat="server" />
        <asp:Panel ID="PnlLinks" runat="server" Visible="False">
            <ul>
                <li><a href="../src/FrmInspect.aspx">實地查核傳票勾選</a></li>
                <li><a href="../src/FrmInspectSetting.aspx?MenuID=INSP01">憑證免送審項目設定</a></li>
                <li><a href="../src/FrmInspectSetting.aspx?MenuID=INSP02">憑證免送審項目列印</a></li>
                <li><a href="../src/FrmPrintInspect.aspx?MenuID=RPT08">實地查核報表</a></li>
            </ul>
        </asp:Panel>
    </form>
</body>
</html>
