<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminAstBarcodes" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminAstBarcodes</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn DataField="[' ']" HeaderText=" " SortExpression="Cmd" />
<asp:BoundColumn DataField="Asset ID" HeaderText="Asset ID" SortExpression="Asset ID" />
<asp:BoundColumn DataField="Asset" HeaderText="Asset" SortExpression="Asset" />
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="Facility" />
<asp:BoundColumn DataField="BarcodePrintQty" HeaderText="BarcodePrintQty" SortExpression="BarcodePrintQty" />
</Columns>
</asp:DataGrid></div>
<div><asp:Button ID="btnClear" runat="server" Text="Clear queue" /></div>
<div><asp:Button ID="btnPrint" runat="server" Text="Print labels" /></div>
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>

</form>
</body>
</html>
