<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmPhraseList.aspx.vb" Inherits="UI.BasicData.Web.FrmPhraseCode" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>片語維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>片語維護</h3>
<table>
<tr>
<td>片語代碼</td><td><asp:TextBox ID="TBID" runat="server" /></td>
</tr>
<tr>
<td>片語內容</td><td><asp:TextBox ID="TBName" runat="server" Columns="60" /></td>
</tr>
<tr>
<td>共用範圍</td>
<td><asp:DropDownList ID="DDLShare" runat="server">
<asp:ListItem Value="0">本人</asp:ListItem>
<asp:ListItem Value="1">同組</asp:ListItem>
<asp:ListItem Value="2">全部</asp:ListItem>
<asp:ListItem Value="3">同部門</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>修改權限</td>
<td><asp:DropDownList ID="DDLEdit" runat="server">
<asp:ListItem Value="0">本人</asp:ListItem>
<asp:ListItem Value="1">同組</asp:ListItem>
<asp:ListItem Value="2">全部</asp:ListItem>
<asp:ListItem Value="3">同部門</asp:ListItem>
</asp:DropDownList></td>
</tr>
<tr>
<td>刪除權限</td>
<td><asp:DropDownList ID="DDLDel" runat="server">
<asp:ListItem Value="0">本人</asp:ListItem>
<asp:ListItem Value="1">同組</asp:ListItem>
<asp:ListItem Value="2">全部</asp:ListItem>
<asp:ListItem Value="3">同部門</asp:ListItem>
</asp:DropDownList></td>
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
<asp:Button ID="BtnBackChoosePhrase" runat="server" Text="回片語選擇" />
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="輸入片語代碼" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="phaCode" HeaderText="代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="phaData" HeaderText="片語內容"></asp:BoundColumn>
<asp:BoundColumn DataField="phaShareKind" HeaderText="共用"></asp:BoundColumn>
<asp:BoundColumn DataField="phaEditKind" HeaderText="修改"></asp:BoundColumn>
<asp:BoundColumn DataField="phaDelKind" HeaderText="刪除"></asp:BoundColumn>
<asp:TemplateColumn HeaderText="部門">
<ItemTemplate>
<asp:Label ID="LBdgDepName" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "depName") %>' ToolTip='<%# DataBinder.Eval(Container.DataItem, "depCode") %>' />
</ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="depCode" Visible="False"></asp:BoundColumn>
<asp:BoundColumn DataField="teaCode" HeaderText="組別"></asp:BoundColumn>
<asp:BoundColumn DataField="usrNo" HeaderText="使用者"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
