<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmPrintInspect.aspx.vb" Inherits="UI.Inspect.Web.FrmPrintInspect" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>實地查核報表</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="實地查核報表" />
        <table>
            <tr>
                <td>年度</td>
                <td><asp:DropDownList ID="DDLAcmYear" runat="server" /></td>
            </tr>
            <tr>
                <td>日期</td>
                <td>
                    <asp:TextBox ID="TBBDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCBDate" runat="server" />
                    ～
                    <asp:TextBox ID="TBEDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCEDate" runat="server" />
                    <asp:Label ID="Label2" runat="server" Text="(民國年/月/日)" />
                </td>
            </tr>
            <tr>
                <td>小組</td>
                <td><asp:DropDownList ID="DDLTeamName" runat="server" /></td>
            </tr>
            <tr>
                <td>經辦單位</td>
                <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
            </tr>
            <tr>
                <td>傳票號碼</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
            </tr>
            <tr>
                <td>計畫</td>
                <td><asp:DropDownList ID="DDLPlan" runat="server" /></td>
            </tr>
            <tr>
                <td>用途別</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
            </tr>
        </table>
        <asp:CheckBox ID="CBDownLoad" runat="server" Text="下載Excel檔" Checked="True" />
        <asp:Button ID="BtnPrint" runat="server" Text="列印" />
    </form>
</body>
</html>
