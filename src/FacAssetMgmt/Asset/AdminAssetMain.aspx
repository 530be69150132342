<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminAssetMain" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminAssetMain</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>
<div><ic:iDropDownList ID="cmbAstType" runat="server" AutoPostBack="true" LookupCat="ASTTYPE" /></div>
<div><ic:iDropDownList ID="cmbAstStatus" runat="server" AutoPostBack="true" LookupCat="ASTSTAT" /></div>
<div><asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn DataField="[' ']" HeaderText=" " SortExpression="Cmd" />
<asp:BoundColumn DataField="Asset ID" HeaderText="Asset ID" SortExpression="Asset ID" />
<asp:BoundColumn DataField="Asset" HeaderText="Asset" SortExpression="Asset" />
<asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="Facility" />
<asp:BoundColumn DataField="AssetQty" HeaderText="AssetQty" SortExpression="AssetQty" />
<asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="Status" />
<asp:BoundColumn DataField="Details" HeaderText="Details" SortExpression="Details" />
</Columns>
</asp:DataGrid></div>

</form>
</body>
</html>
