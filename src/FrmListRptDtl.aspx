<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmListRptDtl.aspx.vb" Inherits="UI.SyneFen.Web.FrmListRptDtl" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>報表六、七明細清單</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>日期區間</td>
                <td>
                    <asp:TextBox ID="TBBDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCBDate" runat="server" />
                    <asp:Label ID="Label2" runat="server" Text="～" />
                    <asp:TextBox ID="TBEDate" runat="server" Width="80px" /><ComponentArt:Calendar ID="UCEDate" runat="server" />
                </td>
            </tr>
            <tr>
                <td>計畫所屬機關</td>
                <td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td>
            </tr>
            <tr>
                <td>計畫提報機關</td>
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
                <td><asp:TextBox ID="TBPayName" runat="server" /></td>
            </tr>
            <tr>
                <td>文號</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
            </tr>
            <tr>
                <td>報表</td>
                <td>
                    <asp:DropDownList ID="DDLRptName" runat="server">
                        <asp:ListItem Value="6" Text="報表六（用途別 0251）" />
                        <asp:ListItem Value="7" Text="報表七（用途別 04）" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>填報狀態</td>
                <td>
                    <asp:DropDownList ID="DDLStatus" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="各項均已填答" />
                        <asp:ListItem Value="1" Text="尚有項目未填答" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>受款人資料</td>
                <td>
                    <asp:DropDownList ID="DDLPayNameFlag" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="無受款人" />
                        <asp:ListItem Value="1" Text="有受款人" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>摘要</td>
                <td><asp:TextBox ID="TBAcmMemo" runat="server" /></td>
            </tr>
        </table>
        <asp:Button ID="BtnPrint" runat="server" Text="查詢" />
        <asp:CheckBox ID="CBShowType" runat="server" Text="直接讀取付款資料" />
        <asp:Button ID="BtnSave" runat="server" Text="儲存群組文號" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10">
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                <asp:BoundColumn DataField="acmPayName" HeaderText="受款人" />
                <asp:BoundColumn DataField="acvMoney" HeaderText="金額" />
                <asp:BoundColumn DataField="acvExchNo" HeaderText="傳票號碼" />
                <asp:BoundColumn DataField="DefFlag" HeaderText="未填答" />
                <asp:BoundColumn DataField="acmWordNum" HeaderText="文號" />
                <asp:TemplateColumn HeaderText="群組文號">
                    <ItemTemplate>
                        <asp:TextBox ID="TBdgGroupWordNum" runat="server" Text='<%# Eval("grpWordNum") %>' ToolTip='<%# Eval("grpWordNum") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                <asp:TemplateColumn HeaderText="原始單據">
                    <ItemTemplate>
                        <asp:HyperLink ID="HLSource" runat="server" Text="開啟" NavigateUrl='<%# GetUrlTxt(Eval("acmWordNum") & "", Eval("acmKidNum") & "", Val(Eval("acmYear") & ""), Val(Eval("acmNo") & ""), Val(Eval("acmNo1") & ""), Val(Eval("acmNo2") & ""), Val(Eval("acpPayYear") & ""), Val(Eval("acpPayNo") & ""), Val(Eval("acpPayNo1") & "")) %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
