<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminAstLoanHistory" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminAstLoanHistory</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><igwas:PersonPickerTextBox ID="txtUser" runat="server" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" /></div>
<div><date:DateTextBox ID="dtTo" runat="server" /></div>
<div><asp:RadioButtonList ID="rbShow" runat="server" RepeatDirection="Horizontal">
<asp:ListItem Value="A" Selected="True">All</asp:ListItem>
<asp:ListItem Value="L">Loaned</asp:ListItem>
<asp:ListItem Value="R">Returned</asp:ListItem>
</asp:RadioButtonList></div>
<div><fam:AssetPickerTextBox ID="txtAsset" runat="server" PickerImageUrl="../images/picker.gif" /></div>
<div><asp:LinkButton ID="lnkDefault" runat="server" Text="Save as default" /></div>
<div><asp:Button ID="btnGenerate" runat="server" Text="Show" /></div>
<div><asp:Button ID="btnBack" runat="server" Text="Back" /></div>
<div><asp:Label ID="lblNoRecords" runat="server" /></div>
<div><asp:CheckBox ID="chkUser" runat="server" AutoPostBack="true" Text="User" /></div>
<div><asp:CheckBox ID="chkAsset" runat="server" AutoPostBack="true" Text="Asset" /></div>
<div><asp:Panel ID="pnlPaging" runat="server">
<asp:LinkButton ID="FirstPage" runat="server" Text="First" />
<asp:PlaceHolder ID="phPreviousPage" runat="server" />
<asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="NextPage" runat="server" Text="Next" />
<asp:LinkButton ID="LastPage" runat="server" Text="Last" />
<asp:Label ID="lblTotalPages" runat="server" />
<div><asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="true" AllowSorting="true" DataKeyField="AssetUseID" PageSize="20">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:Literal ID="litPopup" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
</asp:Panel></div>

</form>
</body>
</html>
