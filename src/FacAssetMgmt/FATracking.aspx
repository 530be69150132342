<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FATracking" %>
<!DOCTYPE html>
<html>
<head>
<title>FATracking</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
<script type="text/javascript">
function FocusControl(id) { var c = document.getElementById(id); if (c) { c.focus(); } }
</script>
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblTitle" runat="server" Text="Front desk" /></div>
<div><asp:Label ID="Label1" runat="server" Text="Code or user name:" /> <asp:TextBox ID="txtInput" runat="server" AutoPostBack="true" /></div>
<div><asp:Label ID="lblStatus" runat="server" /></div>
<div><asp:Label ID="lblHelp" runat="server" /></div>
<asp:Panel ID="pnlUI" runat="server">
<div>User: <asp:Label ID="lblUserDetails" runat="server" /></div>
<div><asp:Label ID="lblHLink" runat="server" /></div>
<div>Held now:</div>
<div><asp:DataGrid ID="Datagrid1" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundColumn DataField="[' ']" HeaderText=" " />
<asp:BoundColumn DataField="Type" HeaderText="Type" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="Start Date" HeaderText="Start Date" />
<asp:BoundColumn DataField="Due Date" HeaderText="Due Date" />
<asp:BoundColumn DataField="Comments" HeaderText="Comments" />
</Columns>
</asp:DataGrid></div>
<div>Approved bookings:</div>
<div><asp:DataGrid ID="Datagrid2" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundColumn DataField="[' ']" HeaderText=" " />
<asp:BoundColumn DataField="Type" HeaderText="Type" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="Date From" HeaderText="Date From" />
<asp:BoundColumn DataField="Date To" HeaderText="Date To" />
<asp:BoundColumn DataField="Approved By" HeaderText="Approved By" />
<asp:BoundColumn DataField="Comments" HeaderText="Comments" />
</Columns>
</asp:DataGrid></div>
</asp:Panel>

</form>
</body>
</html>
