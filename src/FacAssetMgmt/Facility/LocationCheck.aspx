<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.LocationCheck" %>
<!DOCTYPE html>
<html>
<head>
<title>LocationCheck</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
<script type="text/javascript">
function PickFacility(name) {
  if (window.opener && !window.opener.closed) {
    var f = window.opener.document.getElementById('txtFacID');
    if (f) { f.value = name; if (f.onchange) { f.onchange(); } }
  }
  self.close();
}
</script>
</head>
<body>
<form id="form1" runat="server">
<div>Facility <asp:TextBox ID="txtSpecificRoom" runat="server" /></div>
<div><asp:Button ID="btnChkSpecRM" runat="server" Text="Check" /></div>
<div><asp:CheckBox ID="cbxShowPending" runat="server" AutoPostBack="true" Text="Show pending" /></div>
<div><asp:CheckBox ID="cbxShowBooked" runat="server" AutoPostBack="true" Text="Show booked" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:DataGrid ID="dgFacilities" runat="server" AutoGenerateColumns="false" DataKeyField="FacilityID">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><a href="#" onclick="PickFacility('<%# Eval("Facility") %>');return false;">Select</a></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Facility" HeaderText="Facility" />
<asp:BoundColumn DataField="Location" HeaderText="Location" />
<asp:BoundColumn DataField="Capacity" HeaderText="Capacity" />
<asp:BoundColumn DataField="Availability" HeaderText="Availability" />
<asp:TemplateColumn HeaderText="Details"><ItemTemplate></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>

</form>
</body>
</html>
