<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacilityMain" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacilityMain</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>
<div><asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowSorting="true">
<Columns>
<asp:BoundColumn DataField="[' ']" HeaderText=" " SortExpression="Cmd" />
<asp:BoundColumn DataField="Facility ID" HeaderText="Facility ID" SortExpression="Facility ID" />
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="Facility" />
<asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description" />
<asp:BoundColumn DataField="Location" HeaderText="Location" SortExpression="Location" />
<asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="Status" />
<asp:BoundColumn DataField="Details" HeaderText="Details" SortExpression="Details" />
</Columns>
</asp:DataGrid></div>
<div><ic:iDropDownList ID="cmbFacType" runat="server" AutoPostBack="true" LookupCat="FACTYPE" /></div>
<div><ic:iDropDownList ID="cmbFacStatus" runat="server" AutoPostBack="true" LookupCat="FACSTAT" /></div>

</form>
</body>
</html>
