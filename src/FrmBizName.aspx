<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmBizName.aspx.vb" Inherits="UI.BasicData.Web.FrmBizName" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>承辦業務別維護</title>
</head>
<body>
<form id="Form1" runat="server">
<h3>承辦業務別維護</h3>
<table>
<tr>
<td>年度</td><td><asp:TextBox ID="TBYear" runat="server" /></td>
<td>代號</td><td><asp:TextBox ID="TBNo" runat="server" /></td>
</tr>
<tr>
<td>代碼</td><td><asp:TextBox ID="TBID" runat="server" /></td>
<td>簡稱</td><td><asp:TextBox ID="TBAlias" runat="server" /></td>
</tr>
<tr>
<td>名稱</td><td><asp:TextBox ID="TBName" runat="server" /></td>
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
<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="輸入承辦業務代碼" />
<input type="hidden" id="TBFindSql" runat="server" />
</p>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:ButtonColumn CommandName="Select" Text="選"></asp:ButtonColumn>
<asp:BoundColumn DataField="codCodeVer" HeaderText="年度"></asp:BoundColumn>
<asp:BoundColumn DataField="bizCode" HeaderText="代碼"></asp:BoundColumn>
<asp:BoundColumn DataField="bizName" HeaderText="名稱"></asp:BoundColumn>
<asp:BoundColumn DataField="bizCreateDate" HeaderText="建立日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
<asp:BoundColumn DataField="bizStopFlag" HeaderText="停用"></asp:BoundColumn>
<asp:BoundColumn DataField="bizStopDate" HeaderText="停用日期" DataFormatString="{0:yyyy'/'MM'/'dd}"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
