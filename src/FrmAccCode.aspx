<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmAccCode.aspx.vb" Inherits="UI.BasicData.Web.FrmAccCode" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>會計代碼維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>會計代碼維護</h3>
<table>
<tr>
<td>部門</td><td><asp:DropDownList ID="DDLDep" runat="server" AutoPostBack="True" /></td>
</tr>
<tr>
<td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td>
</tr>
</table>
<table>
<tr>
<td valign="top">
已選用途別
<asp:DataGrid ID="DGSelect" runat="server" AutoGenerateColumns="False" CellPadding="3">
<Columns>
<asp:TemplateColumn>
<ItemTemplate>
<asp:CheckBox ID="CBSelect" runat="server" />
</ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="oulOutlayName" HeaderText="用途別"></asp:BoundColumn>
<asp:BoundColumn DataField="accOutlayCode" Visible="False"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
<input type="button" id="BtnSelectedUp" runat="server" value="上移" />
<input type="button" id="BtnSelectedDown" runat="server" value="下移" />
</td>
<td valign="middle">
<asp:Button ID="BtnSelectAll" runat="server" Text="全選" /><br>
<asp:Button ID="BtnSelect" runat="server" Text="選取" /><br>
<asp:Button ID="BtnRemove" runat="server" Text="移除" /><br>
<asp:Button ID="BtnRemoveall" runat="server" Text="全部移除" />
</td>
<td valign="top">
待選用途別
<asp:DataGrid ID="DGUnSelect" runat="server" AutoGenerateColumns="False" CellPadding="3">
<Columns>
<asp:TemplateColumn>
<ItemTemplate>
<asp:CheckBox ID="CBUnSelect" runat="server" />
</ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="oulOutlayName" HeaderText="用途別"></asp:BoundColumn>
<asp:BoundColumn DataField="oulOutlayCode" Visible="False"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
<input type="button" id="BtnUnSelectUp" runat="server" value="上移" />
<input type="button" id="BtnUnSelectDown" runat="server" value="下移" />
</td>
</tr>
</table>
<p>
<asp:Button ID="BtnAdd" runat="server" Text="新增" />
<asp:Button ID="BtnEdit" runat="server" Text="修改" />
<asp:Button ID="BtnDelete" runat="server" Text="刪除" />
<asp:Button ID="BtnSave" runat="server" Text="存檔" />
<asp:Button ID="BtnCancel" runat="server" Text="取消" />
<asp:Button ID="BtnSearch" runat="server" Text="查詢" />
<asp:Button ID="BtnPrint" runat="server" Text="列印" />
<asp:Button ID="BtnExit" runat="server" Text="離開" />
<asp:Button ID="BtnImport" runat="server" Text="匯入" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="dptName" HeaderText="部門"></asp:BoundColumn>
<asp:BoundColumn DataField="plnPlanName" HeaderText="計畫名稱"></asp:BoundColumn>
<asp:BoundColumn DataField="accDepCode" HeaderText="部門代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="accCodeVer" HeaderText="年度"></asp:BoundColumn>
<asp:BoundColumn DataField="accPlanCode" HeaderText="計畫代碼"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
