<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmDepCode.aspx.vb" Inherits="UI.BasicData.Web.FrmDepCode" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>部門代碼維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>部門代碼維護</h3>
<table>
<tr>
<td>部門代碼</td><td><asp:TextBox ID="TBID" runat="server" /></td>
<td>部門代號</td><td><asp:TextBox ID="TBNo" runat="server" /></td>
</tr>
<tr>
<td>部門名稱</td><td><asp:TextBox ID="TBName" runat="server" /></td>
<td>部門簡稱</td><td><asp:TextBox ID="TBAliasName" runat="server" /></td>
</tr>
<tr>
<td>層級</td><td><asp:TextBox ID="TBLevel" runat="server" /></td>
<td>隊別</td><td><asp:DropDownList ID="DDLTeam" runat="server" /></td>
</tr>
<tr>
<td>預算部門</td>
<td><asp:DropDownList ID="DDLBgtFlag" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
<td>業務部門</td>
<td><asp:DropDownList ID="DDLBizFlag" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>列管部門</td>
<td><asp:DropDownList ID="DDLCtrlFlag" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
<td>隊別部門</td>
<td><asp:DropDownList ID="DDLTeamFlag" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>建立日期</td><td><asp:TextBox ID="TBCreateDate" runat="server" /></td>
<td>停用</td>
<td><asp:DropDownList ID="DDLStop" runat="server">
<asp:ListItem Value="0">否</asp:ListItem>
<asp:ListItem Value="1">是</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>停用日期</td><td><asp:TextBox ID="TBStopDate" runat="server" /></td>
<td></td><td></td>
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
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="輸入部門代碼" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="dptCode" HeaderText="部門代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="dptName" HeaderText="部門名稱"></asp:BoundColumn>
<asp:BoundColumn DataField="dptAliasNo" HeaderText="部門代號"></asp:BoundColumn>
<asp:BoundColumn DataField="dptCreateDate" HeaderText="建立日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="dptStopFlag" HeaderText="停用"></asp:BoundColumn>
<asp:BoundColumn DataField="dptStopDate" HeaderText="停用日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
