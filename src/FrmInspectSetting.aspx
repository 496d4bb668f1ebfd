<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmInspectSetting.vb" Inherits="UI.Inspect.Web.FrmInspectSetting" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>憑證免送審項目設定</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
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
                <td>預算單位</td>
                <td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td>
            </tr>
            <tr>
                <td>經辦單位</td>
                <td><asp:DropDownList ID="DDLWorkDepName" runat="server" /></td>
            </tr>
            <tr>
                <td>計畫</td>
                <td><asp:DropDownList ID="DDLPlanName" runat="server" /></td>
            </tr>
            <tr>
                <td>用途別</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
            </tr>
            <tr>
                <td>金額</td>
                <td><asp:TextBox ID="TBMoney" runat="server" /></td>
            </tr>
            <tr>
                <td>受款人</td>
                <td>
                    <asp:TextBox ID="TBPayName" runat="server" />
                    <asp:DropDownList ID="DDLPayNameFlag" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="已付款無受款人" />
                        <asp:ListItem Value="1" Text="已付款有受款人" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>傳票號碼</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
            </tr>
            <tr>
                <td>摘要</td>
                <td><asp:TextBox ID="TBMemo" runat="server" /></td>
            </tr>
            <tr style="<%= strShowFlag(1) %>">
                <td>狀態</td>
                <td>
                    <asp:DropDownList ID="DDLInspectStatus" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="1" Text="已勾選" />
                        <asp:ListItem Value="0" Text="未勾選" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr style="<%= strShowFlag(0) %>">
                <td>金額別</td>
                <td>
                    <asp:DropDownList ID="DDLMoneyKind" runat="server">
                        <asp:ListItem Value="1" Text="簽證金額" />
                        <asp:ListItem Value="2" Text="實付金額" />
                    </asp:DropDownList>
                </td>
            </tr>
        </table>
        <asp:Button ID="BtnList" runat="server" Text="查詢" />
        <asp:Button ID="BtnPrint" runat="server" Text="列印" />
        <div style="<%= strShowFlag(1) %>">
            <asp:Button ID="BtnSave" runat="server" Text="存檔" />
            <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="20">
                <PagerStyle Mode="NumericPages" />
                <Columns>
                    <asp:TemplateColumn HeaderText="免送審">
                        <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="傳票號碼">
                        <ItemTemplate><asp:HyperLink ID="HLAcmWordNum" runat="server" Target="_blank" Text='<%# Eval("acmWordNum") & "" %>' NavigateUrl='<%# GetUrlTxt(Eval("acmWordNum") & "", Eval("acmKidNum") & "", Eval("acmYear"), Eval("acmNo"), Eval("acmNo1"), Eval("acmNo2"), Eval("acpPayYear"), Eval("acpPayNo"), Eval("acpPayNo1")) %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
                    <asp:BoundColumn DataField="acmNoPrv" Visible="False" />
                    <asp:BoundColumn DataField="acmNo" HeaderText="傳票序號" />
                    <asp:BoundColumn DataField="acvNo" HeaderText="項次" />
                    <asp:BoundColumn DataField="acmNo1" Visible="False" />
                    <asp:BoundColumn DataField="acvNo1" Visible="False" />
                    <asp:BoundColumn DataField="acmNo2" Visible="False" />
                    <asp:BoundColumn DataField="acvNo2" Visible="False" />
                    <asp:BoundColumn DataField="acpPayYear" Visible="False" />
                    <asp:BoundColumn DataField="acpPayNo" Visible="False" />
                    <asp:BoundColumn DataField="acvSubNo" Visible="False" />
                    <asp:BoundColumn DataField="acpPayNo1" Visible="False" />
                    <asp:BoundColumn DataField="acvSubNo1" Visible="False" />
                    <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,0}" ItemStyle-HorizontalAlign="Right" />
                    <asp:BoundColumn DataField="inspect" Visible="False" />
                    <asp:BoundColumn DataField="PlanName" HeaderText="分支計畫" />
                    <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                    <asp:BoundColumn DataField="acmPayName" HeaderText="受款人" />
                    <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                    <asp:TemplateColumn HeaderText="備註">
                        <ItemTemplate><asp:HyperLink ID="HLMemo" runat="server" Target="_blank" Text="備註" NavigateUrl='<%# "FrmEditInspectMemo.aspx?acmyear=" & Eval("acmYear") & "&acmno=" & Eval("acmNo") & "&acmno1=" & Eval("acmNo1") & "&acmnoprv=" & Eval("acmNoPrv") & "&acmmemo=" & Server.UrlEncode(Eval("acmMemo") & "") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </div>
    </form>
</body>
</html>
