<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmInspect.aspx.vb" Inherits="UI.Inspect.Web.FrmInspect" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>實地查核傳票勾選</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>製票日期</td>
                <td>
                    <asp:TextBox ID="TBBDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCBDate" runat="server" />
                    ～
                    <asp:TextBox ID="TBEDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCEDate" runat="server" />
                    <asp:Label ID="Label2" runat="server" Text="(民國年/月/日)" />
                </td>
            </tr>
            <tr>
                <td>計畫</td>
                <td><asp:DropDownList ID="DDLPlan" runat="server" /></td>
            </tr>
            <tr>
                <td>用途別</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
            </tr>
            <tr>
                <td>傳票號碼</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
            </tr>
            <tr>
                <td>經辦單位</td>
                <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
            </tr>
            <tr>
                <td>受款人</td>
                <td><asp:TextBox ID="TBPayName" runat="server" /></td>
            </tr>
            <tr>
                <td>金額</td>
                <td><asp:TextBox ID="TBMoney" runat="server" /></td>
            </tr>
            <tr>
                <td>摘要</td>
                <td><asp:TextBox ID="TBMemo" runat="server" /></td>
            </tr>
            <tr>
                <td>狀態</td>
                <td>
                    <asp:DropDownList ID="DDLStatus" runat="server">
                        <asp:ListItem Value="0" Text="全部" />
                        <asp:ListItem Value="1" Text="已勾選" />
                        <asp:ListItem Value="2" Text="未勾選" />
                    </asp:DropDownList>
                </td>
            </tr>
        </table>
        <asp:Button ID="BtnListData" runat="server" Text="查詢" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="實地查核">
                    <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
                <asp:BoundColumn DataField="acmMarkDate" HeaderText="製票日期" DataFormatString="{0:yyyy/MM/dd}" />
                <asp:BoundColumn DataField="acmWordNum" HeaderText="傳票號碼" />
                <asp:BoundColumn DataField="WorkDepName" HeaderText="經辦單位" />
                <asp:BoundColumn DataField="PlanName" HeaderText="分支計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                <asp:BoundColumn DataField="acmPayName" HeaderText="受款人" />
                <asp:BoundColumn DataField="acmMoney" HeaderText="金額" DataFormatString="{0:#,0}" ItemStyle-HorizontalAlign="Right" />
                <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="經辦人" />
                <asp:BoundColumn DataField="acmNo" Visible="False" />
                <asp:BoundColumn DataField="acmNo1" Visible="False" />
                <asp:BoundColumn DataField="Inspect" Visible="False" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
