<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmOutlayCode.aspx.vb" Inherits="UI.BasicData.Web.FrmOutlayCode" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>用途別代碼維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>用途別代碼維護</h3>
<table>
<tr>
<td>年度</td><td><asp:TextBox ID="TBYear" runat="server" /></td>
<td>代號</td><td><asp:TextBox ID="TBNo" runat="server" /></td>
</tr>
<tr>
<td>用途別代碼</td><td><asp:TextBox ID="TBID" runat="server" /></td>
<td>簡稱</td><td><asp:TextBox ID="TBAliasName" runat="server" /></td>
</tr>
<tr>
<td>用途別名稱</td><td><asp:TextBox ID="TBName" runat="server" /></td>
<td>計畫類別</td><td><asp:DropDownList ID="DDLPlanCateName" runat="server" /></td>
</tr>
<tr>
<td>級別</td><td><asp:TextBox ID="TBLevel" runat="server" /></td>
<td>最末級別</td><td><asp:TextBox ID="TBEndLevel" runat="server" /></td>
</tr>
<tr>
<td>經資門別</td>
<td><asp:DropDownList ID="DDLAccKind" runat="server">
<asp:ListItem Value="1">經常門</asp:ListItem>
<asp:ListItem Value="2">資本門</asp:ListItem>
</asp:DropDownList></td>
<td>歲入歲出別</td>
<td><asp:DropDownList ID="DDLOulType" runat="server">
<asp:ListItem Value="2">歲出</asp:ListItem>
<asp:ListItem Value="1">歲入</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>末級</td>
<td><asp:DropDownList ID="DDLFinalLevel" runat="server">
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
<td>對應計畫</td>
<td><asp:DropDownList ID="DDLMapPlan" runat="server">
<asp:ListItem Value="N">否</asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>檢核號</td><td><asp:TextBox ID="TBCheckNo" runat="server" /></td>
<td>建立日期</td><td><asp:TextBox ID="TBCreateDate" runat="server" /></td>
</tr>
<tr>
<td>停用</td>
<td><asp:DropDownList ID="DDLStop" runat="server">
<asp:ListItem Value="0">否</asp:ListItem>
<asp:ListItem Value="1">是</asp:ListItem>
</asp:DropDownList></td>
<td>停用日期</td><td><asp:TextBox ID="TBStopDate" runat="server" /></td>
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
<asp:Button ID="BtnImportGBA" runat="server" Text="GBA匯入" />
<asp:Button ID="Button1" runat="server" Text="Button1" Visible="False" />
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="輸入用途別代碼" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="codCodeVer" HeaderText="年度"></asp:BoundColumn>
<asp:BoundColumn DataField="oulOutlayCode" HeaderText="用途別代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="oulOutlayName" HeaderText="用途別名稱"></asp:BoundColumn>
<asp:BoundColumn DataField="oulLevel" HeaderText="級別"></asp:BoundColumn>
<asp:BoundColumn DataField="oulCreateDate" HeaderText="建立日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="oulStopFlag" HeaderText="停用"></asp:BoundColumn>
<asp:BoundColumn DataField="oulStopDate" HeaderText="停用日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="oulLevelEnd" HeaderText="最末級別"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
