<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmEditInspectMemo.aspx.vb" Inherits="UI.Inspect.Web.FrmEditInspectMemo" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>備註</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="備註" /><br />
        <asp:TextBox ID="TBMemo" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /><br />
        <asp:CheckBox ID="CBAll" runat="server" Text="整張傳票各項次一併勾選" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" /><br />
        <asp:Label ID="Label2" runat="server" />
    </form>
</body>
</html>
