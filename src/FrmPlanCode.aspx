<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmPlanCode.aspx.vb" Inherits="UI.BasicData.Web.FrmPlanCode" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>計畫代碼維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>計畫代碼維護</h3>
<table>
<tr>
<td>年度</td><td><asp:TextBox ID="TBYear" runat="server" /></td>
<td>代號</td><td><asp:TextBox ID="TBNo" runat="server" /></td>
</tr>
<tr>
<td>計畫代碼</td><td><asp:TextBox ID="TBID" runat="server" /></td>
<td>簡稱</td><td><asp:TextBox ID="TBAliasName" runat="server" /></td>
</tr>
<tr>
<td>計畫名稱</td><td><asp:TextBox ID="TBName" runat="server" /></td>
<td>計畫類別</td><td><asp:DropDownList ID="DDLPlanCateName" runat="server" /></td>
</tr>
<tr>
<td>級別</td><td><asp:TextBox ID="TBLevel" runat="server" /></td>
<td>最末級別</td><td><asp:TextBox ID="TBEndLevel" runat="server" /></td>
</tr>
<tr>
<td>借貸別</td>
<td><asp:DropDownList ID="DDLDebit" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="D">借</asp:ListItem>
<asp:ListItem Value="C">貸</asp:ListItem>
</asp:DropDownList></td>
<td>經資門別</td>
<td><asp:DropDownList ID="DDLAccKind" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="1">經常門</asp:ListItem>
<asp:ListItem Value="2">資本門</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>歲入歲出別</td>
<td><asp:DropDownList ID="DDLPlanKind" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="1">歲入</asp:ListItem>
<asp:ListItem Value="2">歲出</asp:ListItem>
</asp:DropDownList></td>
<td>計畫性質</td>
<td><asp:DropDownList ID="DDLPlanType" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="1">一般計畫</asp:ListItem>
<asp:ListItem Value="2">專案計畫</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>沖減</td>
<td><asp:DropDownList ID="DDLAbateKind" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
<td>被沖減</td>
<td><asp:DropDownList ID="DDLAbatedKind" runat="server">
<asp:ListItem Value=""></asp:ListItem>
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>末級</td>
<td><asp:DropDownList ID="DDLFinalLevel" runat="server">
<asp:ListItem Value="Y">是</asp:ListItem>
<asp:ListItem Value="N">否</asp:ListItem>
</asp:DropDownList></td>
<td>檢核號</td><td><asp:TextBox ID="TBCheckNo" runat="server" /></td>
</tr>
<tr>
<td>代號一</td><td><asp:TextBox ID="TBAliasNo1" runat="server" /></td>
<td>代號二</td><td><asp:TextBox ID="TBAliasNo2" runat="server" /></td>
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
<asp:Button ID="BtnImport" runat="server" Text="匯入" />
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="請輸入計畫代碼" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="codCodeVer" HeaderText="年度"></asp:BoundColumn>
<asp:BoundColumn DataField="plnPlanCode" HeaderText="計畫代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="plnPlanName" HeaderText="計畫名稱"></asp:BoundColumn>
<asp:BoundColumn DataField="plnLevel" HeaderText="級別"></asp:BoundColumn>
<asp:BoundColumn DataField="plnCreateDate" HeaderText="建立日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="plnStopFlag" HeaderText="停用"></asp:BoundColumn>
<asp:BoundColumn DataField="plnStopDate" HeaderText="停用日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="plnLevelEnd" HeaderText="最末級別"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
