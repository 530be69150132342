<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.ModuleAssignFacility" %>
<!DOCTYPE html>
<html>
<head>
<title>ModuleAssignFacility</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><ic:iDropDownList ID="ddlRoomType" runat="server" AutoPostBack="true" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:DataGrid ID="dgFacilities" runat="server" AutoGenerateColumns="false" DataKeyField="FacilityID">
<Columns>
<asp:BoundColumn DataField="Facility" HeaderText="Facility" />
<asp:BoundColumn DataField="SeatingCapacity" HeaderText="Capacity" />
<asp:BoundColumn DataField="Total" HeaderText="Bookings" />
<asp:BoundColumn DataField="Match" HeaderText="Free" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="lbnAssign" runat="server" CommandName="Assign" Text="Assign" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>

</form>
</body>
</html>
